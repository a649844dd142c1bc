Imports taltaTro.SystemController.Registration

' Registers a program for the auto-updater, lists the programs registered for update and
' starts the updater.
Module Program
    Function Main(Args As String()) As Integer
        ' Init takes the name, version, folder and exe path in that order, so fewer than four
        ' arguments end the run with exit code 1.
        If Args.Length < 4 Then
            Console.WriteLine("Usage: mono Example.exe <name> <version> <folder> <exe path>")
            Return 1
        End If

        Dim Registry As New taltaTro_Registry
        ' Init comes before every other call here, as in the tests, and gives False when the name
        ' is empty.
        If Not Registry.Init(Args(0), Args(1), Args(2), Args(3)) Then
            Console.WriteLine("Init failed for the name """ & Args(0) & """.")
            Return 1
        End If

        Registry.RegisterForAutoUpdating()
        ' Registering first puts this program's own name among the names listed.
        For Each App As String In Registry.GetApplicationsRegistredForUpdate()
            Console.WriteLine(App & ": version " & Registry.GetAppVersion(App) & ", path " & Registry.GetAppPath(App))
        Next
        ' StartUpdater's Boolean is printed as True or False, and it is False when the updater's
        ' stored EXEPATH is empty.
        Console.WriteLine("Updater started: " & Registry.StartUpdater())
        Return 0
    End Function
End Module
