' Stores and reads per-application settings through the Visual Basic SaveSetting/GetSetting store,
' all under one company key, with separate sections for each application, for an auto-updater and
' for an info-collection area. Init must run first, because the other methods key their reads and
' writes on the name, version and paths it records. RegisterForAutoUpdating merges the current
' application into a "#"-delimited list in the updater section and mirrors its version into a
' version.dat file in the application folder. GetAppVersion and SetAppVersion read and write that
' same pair of stores for any named application. Failures are caught and turned into a False,
' Nothing or default result.
Imports Microsoft.VisualBasic
Imports System.IO

Public Class taltaTro_Registry

    Private m_Version As String
    Private m_ApplicationPath As String
    Private m_AppName As String
    ''' <summary>
    ''' The company name is the top-level key for every call; the next three fields name the updater
    ''' section, the value in it holding the application list, and the info-collection section.
    ''' </summary>
    Private m_Company As String = "Example Software"
    Private m_AUAppName As String = "taltaTro AutoUpdater"
    Private m_AUAppList As String = "APP_LIST"
    Private m_InfoCollector As String = "taltaTro InfoCollection"
    Private m_ExEPath As String

    Public Function Init(YourApplicationName As String, YourApplicationVersion As String, YourApplicationPath As String, YourApplicationExEPath As String) As Boolean
        Try
            m_Version = YourApplicationVersion
            m_AppName = YourApplicationName
            m_ApplicationPath = YourApplicationPath
            m_ExEPath = YourApplicationExEPath

            ' Records this application's folder under its name in the info-collection section,
            ' which GetAppPath falls back to.
            SaveSetting(m_Company, m_InfoCollector, m_AppName, m_ApplicationPath)

            ' SaveRegSetting writes into the section named by m_AppName, so the fields above must
            ' be assigned before these calls.
            Call SaveRegSetting("VERSION", m_Version)
            Call SaveRegSetting("PATH", m_ApplicationPath)
            Call SaveRegSetting("EXEPATH", m_ExEPath)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StartUpdater() As Boolean
        Try
            ' If no EXEPATH is stored the path is empty, and the error Shell raises is caught and
            ' reported as False.
            Dim AupPath As String = GetSetting(m_Company, m_AUAppName, "EXEPATH", "")
            Shell(AupPath, AppWinStyle.NormalNoFocus)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetApplicationsRegistredForUpdate() As List(Of String)
        Try
            Dim AppList As New List(Of String)
            Dim ApplicationsRegistredForUpdate As String = GetSetting(m_Company, m_AUAppName, m_AUAppList, "")
            Dim ApplicationsArray() As String
            Dim x As Integer
            Dim tmpapp As String

            ' Example: "A#B#A#" splits into "A", "B", "A" and "", and the loop keeps only A and B,
            ' because empty and repeated entries are skipped.
            ApplicationsArray = Split(ApplicationsRegistredForUpdate, "#")
            For x = 0 To ApplicationsArray.Length - 1
                tmpapp = ApplicationsArray(x)
                If Len(tmpapp) > 0 And Not AppList.Contains(tmpapp) Then AppList.Add(tmpapp)
            Next

            Return AppList
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Function RegisterForAutoUpdating() As Boolean
        Try
            ' If the list read fails it is Nothing, and the Contains call then throws, so the
            ' method returns False.
            Dim AppList As List(Of String) = GetApplicationsRegistredForUpdate()
            If Len(m_AppName) > 0 And Not AppList.Contains(m_AppName) Then AppList.Add(m_AppName)

            ' Every entry gets a trailing "#", so [A, B] is stored as "A#B#"; the parser above
            ' discards the empty piece after the last separator.
            Dim ApplicationsRegistredForUpdate As String = ""
            For Each App As String In AppList
                ApplicationsRegistredForUpdate = ApplicationsRegistredForUpdate & App & "#"
            Next

            SaveSetting(m_Company, m_AUAppName, m_AUAppList, ApplicationsRegistredForUpdate)
            ' The same version goes to the updater section, as name_VERSION, and to the
            ' application's own section, where GetAppVersion reads it.
            SaveSetting(m_Company, m_AUAppName, m_AppName & "_VERSION", m_Version)
            SaveSetting(m_Company, m_AUAppName, m_AppName, m_ApplicationPath)
            SaveSetting(m_Company, m_AppName, "VERSION", m_Version)

            ' A failed version.dat write is ignored, and the registry changes above still stand,
            ' so True is returned.
            Try
                Dim fnr As Integer = FreeFile()
                FileOpen(fnr, m_ApplicationPath & "\version.dat", OpenMode.Output)
                Print(fnr, m_Version & vbNewLine)
                FileClose(fnr)

            Catch ex As Exception

            End Try

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SaveRegSetting(Key As String, Value As String) As Boolean
        Try
            SaveSetting(m_Company, m_AppName, Key, Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetInfoColletionData(Key As String) As String
        Try
            Return GetSetting(m_Company, m_InfoCollector, Key, "")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function SetInfoColletionData(Key As String, Value As String) As Boolean
        Try
            SaveSetting(m_Company, m_InfoCollector, Key, Value)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function GetRegSetting(Key As String, Optional DefaultValue As String = Nothing) As String
        Try
            Return GetSetting(m_Company, m_AppName, Key, DefaultValue)
        Catch ex As Exception
            Return DefaultValue
        End Try
    End Function

    Public Function GetAppVersion(AppName As String) As String
        Try

            ' When the application is not registered with the updater, this instance's own folder
            ' is used as the path.
            Dim AppPath As String = GetSetting(m_Company, m_AUAppName, AppName, m_ApplicationPath)
            Dim Version As String = GetSetting(m_Company, AppName, "VERSION", "")

            ' version.dat is read only when the registry holds no version; Input takes the first
            ' delimited field of the file.
            If Len(Version) = 0 Then
                Dim fnr As Integer = FreeFile()
                Try
                    'Versionsdatei einlesen, falls vorhanden
                    If System.IO.File.Exists(AppPath & "\version.dat") Then
                        FileOpen(fnr, AppPath & "\version.dat", OpenMode.Input)
                        Input(fnr, Version)
                        FileClose(fnr)
                    End If

                Catch ex As Exception
                    FileClose(fnr)
                End Try
            End If
            Return Version

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function GetAppPath(AppName As String) As String
        Try
            Dim AppPath As String

            AppPath = GetSetting(m_Company, m_AUAppName, AppName, m_ApplicationPath)
            ' Because the first lookup defaults to this instance's path, the info-collection
            ' fallback runs only when the stored value or that path is empty.
            If Len(AppPath) = 0 Then AppPath = GetSetting(m_Company, m_InfoCollector, AppName, m_ApplicationPath)

            Return AppPath
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Function SetAppVersion(AppName As String, Version As String) As Boolean
        Try

            ' The version is written to both registry locations before the file, so a failed file
            ' write still leaves them updated and returns True.
            Dim AppPath As String = GetSetting(m_Company, m_AUAppName, AppName, m_ApplicationPath)
            SaveSetting(m_Company, AppName, "VERSION", Version)
            SaveSetting(m_Company, m_AUAppName, AppName & "_VERSION", Version)

            Try
                Dim fnr As Integer = FreeFile()
                FileOpen(fnr, AppPath & "\version.dat", OpenMode.Output)
                Print(fnr, Version & vbNewLine)
                FileClose(fnr)
            Catch ex As Exception

            End Try

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


End Class
