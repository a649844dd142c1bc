Imports System.IO
Imports System.Threading
Imports Xunit
Imports taltaTro.SystemController.Registration

' The tests stand in one class, so xunit runs them one after another: they share the updater's
' list of registered programs and its EXEPATH. The store persists under the home folder, so each
' program name is new to the run.
Public Class RegistryTests
    Implements IDisposable

    Private Const Company As String = "Example Software"
    Private Const Updater As String = "taltaTro AutoUpdater"
    ''' <summary>
    ''' Xunit builds a new class instance for each test, so each test gets its own temporary folder,
    ''' and Dispose deletes that folder with everything in it.
    ''' </summary>
    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Folder, True)
    End Sub

    Private Shared Function NewName() As String
        ' The "N" format gives 32 hex digits without hyphens, so no name repeats one left in the
        ' store by an earlier run.
        Return "Test " & Guid.NewGuid().ToString("N")
    End Function

    ' A program joins the library by creating an instance and calling Init.
    Private Shared Function StartProgram(Name As String, Version As String, Folder As String) As taltaTro_Registry
        Dim Registry As New taltaTro_Registry
        ' The exe path is the folder plus "/app.exe", which Init_StoresVersionAndPaths expects
        ' under EXEPATH.
        Assert.True(Registry.Init(Name, Version, Folder, Folder & "/app.exe"))
        Return Registry
    End Function

    <Fact>
    Public Sub Init_StoresVersionAndPaths()
        Dim Name As String = NewName()
        StartProgram(Name, "1.0", m_Folder)
        ' Init writes three keys under the program's own section and records the folder under the
        ' program's name in the "taltaTro InfoCollection" section.
        Assert.Equal("1.0", GetSetting(Company, Name, "VERSION"))
        Assert.Equal(m_Folder, GetSetting(Company, Name, "PATH"))
        Assert.Equal(m_Folder & "/app.exe", GetSetting(Company, Name, "EXEPATH"))
        Assert.Equal(m_Folder, GetSetting(Company, "taltaTro InfoCollection", Name))
    End Sub

    <Fact>
    Public Sub Init_EmptyName_GivesFalse()
        Assert.False(New taltaTro_Registry().Init("", "1.0", m_Folder, "app.exe"))
    End Sub

    <Fact>
    Public Sub RegSetting_ReadsBackWhatWasSaved()
        Dim Name As String = NewName()
        ' A second instance with the same name reads the value, so the setting outlives the
        ' instance that saved it.
        Assert.True(StartProgram(Name, "1.0", m_Folder).SaveRegSetting("Colour", "blue"))
        Assert.Equal("blue", StartProgram(Name, "1.0", m_Folder).GetRegSetting("Colour", "red"))
    End Sub

    <Fact>
    Public Sub GetRegSetting_KeyNeverStored_GivesDefault()
        Assert.Equal("red", StartProgram(NewName(), "1.0", m_Folder).GetRegSetting("Colour", "red"))
    End Sub

    <Fact>
    Public Sub InfoCollectionData_IsSharedBetweenPrograms()
        Dim Key As String = NewName()
        ' A key written by one program is read by a program with another name, and a key never
        ' written reads as "".
        Assert.True(StartProgram(NewName(), "1.0", m_Folder).SetInfoColletionData(Key, "shared"))
        Dim Reader As taltaTro_Registry = StartProgram(NewName(), "1.0", m_Folder)
        Assert.Equal("shared", Reader.GetInfoColletionData(Key))
        Assert.Equal("", Reader.GetInfoColletionData(NewName()))
    End Sub

    <Fact>
    Public Sub RegisterForAutoUpdating_ListsProgramAndWritesVersion()
        Dim Name As String = NewName()
        Assert.True(StartProgram(Name, "1.2", m_Folder).RegisterForAutoUpdating())
        ' The check only needs the name followed by "#" somewhere in APP_LIST.
        Assert.Contains(Name & "#", GetSetting(Company, Updater, "APP_LIST"))
        Assert.Equal(m_Folder, GetSetting(Company, Updater, Name))
        Assert.Equal("1.2", GetSetting(Company, Updater, Name & "_VERSION"))
        Assert.Equal("1.2", GetSetting(Company, Name, "VERSION"))
        ' Trim allows for a line end after the version in version.dat.
        Assert.Equal("1.2", File.ReadAllText(Path.Combine(m_Folder, "version.dat")).Trim())
    End Sub

    <Fact>
    Public Sub RegisterForAutoUpdating_Twice_ListsProgramOnce()
        Dim Name As String = NewName()
        StartProgram(Name, "1.0", m_Folder).RegisterForAutoUpdating()
        StartProgram(Name, "1.1", m_Folder).RegisterForAutoUpdating()
        ' Assert.Single with a value demands exactly one entry equal to Name, so registering again
        ' with a new version adds no second entry.
        Assert.Single(New taltaTro_Registry().GetApplicationsRegistredForUpdate(), Name)
    End Sub

    <Fact>
    Public Sub GetApplicationsRegistredForUpdate_GivesNamesInOrder()
        Dim First As String = NewName(), Second As String = NewName()
        StartProgram(First, "1.0", m_Folder).RegisterForAutoUpdating()
        StartProgram(Second, "1.0", m_Folder).RegisterForAutoUpdating()
        Dim Names As List(Of String) = New taltaTro_Registry().GetApplicationsRegistredForUpdate()
        ' Programs registered earlier in the run may come first, so only the last two names are
        ' compared, after checking that no name appears twice.
        Assert.Equal(Names.Count, Names.Distinct().Count())
        Assert.Equal(New String() {First, Second}, Names.Skip(Names.Count - 2))
    End Sub

    <Fact>
    Public Sub GetAppVersion_ReadsAnotherProgramsVersion()
        Dim Name As String = NewName()
        StartProgram(Name, "2.0", m_Folder)
        ' The reader's folder "elsewhere" is never created; the version is found from the other
        ' program's name alone.
        Assert.Equal("2.0", StartProgram(NewName(), "1.0", "elsewhere").GetAppVersion(Name))
    End Sub

    <Fact>
    Public Sub GetAppVersion_NoVersionStored_ReadsVersionFile()
        Dim Name As String = NewName()
        ' No VERSION key is written, only the updater entry naming the folder, so the version must
        ' come from version.dat there, with its line end removed.
        SaveSetting(Company, Updater, Name, m_Folder)
        File.WriteAllText(Path.Combine(m_Folder, "version.dat"), "2.5" & vbNewLine)
        Assert.Equal("2.5", StartProgram(NewName(), "1.0", Path.GetTempPath()).GetAppVersion(Name))
    End Sub

    <Fact>
    Public Sub GetAppPath_ReadsAnotherProgramsPath()
        Dim Name As String = NewName()
        StartProgram(Name, "1.0", m_Folder).RegisterForAutoUpdating()
        Assert.Equal(m_Folder, StartProgram(NewName(), "1.0", "elsewhere").GetAppPath(Name))
    End Sub

    <Fact>
    Public Sub GetAppPath_FallsBackToOwnPathThenInfoCollection()
        Dim Reader As taltaTro_Registry = StartProgram(NewName(), "1.0", "elsewhere")
        ' For a name with no entries at all, GetAppPath gives the reader's own folder.
        Assert.Equal("elsewhere", Reader.GetAppPath(NewName()))

        Dim Name As String = NewName()
        StartProgram(Name, "1.0", m_Folder)
        ' With the updater entry emptied, the only path left is the folder Init recorded in
        ' InfoCollection.
        SaveSetting(Company, Updater, Name, "")
        Assert.Equal(m_Folder, Reader.GetAppPath(Name))
    End Sub

    <Fact>
    Public Sub SetAppVersion_WritesBothKeysAndVersionFile()
        Dim Name As String = NewName()
        StartProgram(Name, "1.0", m_Folder).RegisterForAutoUpdating()
        ' A program of another name changes the version in both sections and in the registered
        ' folder's version.dat.
        Assert.True(StartProgram(NewName(), "1.0", "elsewhere").SetAppVersion(Name, "3.0"))
        Assert.Equal("3.0", GetSetting(Company, Name, "VERSION"))
        Assert.Equal("3.0", GetSetting(Company, Updater, Name & "_VERSION"))
        Assert.Equal("3.0", File.ReadAllText(Path.Combine(m_Folder, "version.dat")).Trim())
    End Sub

    <Fact>
    Public Sub StartUpdater_StartsTheRegisteredUpdater()
        ' The stub path climbs four folders up from the folder the test binaries run from.
        Dim Stub As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/autoupdater.sh"))
        Dim Log As String = Path.Combine(m_Folder, "updater.log")
        ' The updater registers itself by calling Init with its command line as exe path.
        Assert.True(New taltaTro_Registry().Init(Updater, "1.0", m_Folder, Stub & " " & Log))
        Assert.True(StartProgram(NewName(), "1.0", m_Folder).StartUpdater())

        ' Shell does not wait for the updater to finish.
        For Waited As Integer = 1 To 100
            If File.Exists(Log) Then Exit For
            Thread.Sleep(100)
        Next
        Assert.Contains("autoupdater started: " & Log, File.ReadAllText(Log))
    End Sub

    <Fact>
    Public Sub StartUpdater_NoUpdaterRegistered_GivesFalse()
        ' This overwrites the updater's shared EXEPATH, and an empty value makes StartUpdater give
        ' False.
        SaveSetting(Company, Updater, "EXEPATH", "")
        Assert.False(StartProgram(NewName(), "1.0", m_Folder).StartUpdater())
    End Sub
End Class
