Option Strict On

Imports Microsoft.Win32
Imports System.Collections.Generic

Friend NotInheritable Class OdbcDriverCatalog
    Private Sub New()
    End Sub

    Public Shared Function GetDataSources() As List(Of ConnectionProfile)
        Return LoadSortedDataSources()
    End Function

    Public Shared Function LoadSortedDataSources() As List(Of ConnectionProfile)
        Dim dataSources As New Dictionary(Of String, ConnectionProfile)(StringComparer.OrdinalIgnoreCase)
        ' The registry view follows the process bitness, so only data sources visible to this
        ' process's architecture are listed, and each profile is tagged with that architecture.
        Dim view As RegistryView = If(IntPtr.Size = 8, RegistryView.Registry64, RegistryView.Registry32)
        Dim architecture As String = If(IntPtr.Size = 8, "x64", "x86")

        ' The user hive is read before the system hive, so on a name clash the user entry keeps
        ' the plain name as its key and the system entry gets a scope-suffixed key.
        AddDataSourcesFromHive(
            RegistryHive.CurrentUser,
            view,
            "Software\",
            "User",
            architecture,
            dataSources)

        AddDataSourcesFromHive(
            RegistryHive.LocalMachine,
            view,
            "Software\",
            "System",
            architecture,
            dataSources)

        Dim result As New List(Of ConnectionProfile)(dataSources.Values)
        result.Sort(Function(left, right)
                        Return StringComparer.CurrentCultureIgnoreCase.Compare(left.Name, right.Name)
                    End Function)
        Return result
    End Function

    Public Shared Sub LoadDataSourceDetails(profile As ConnectionProfile)
        If profile Is Nothing OrElse profile.DetailsLoaded Then
            Return
        End If

        Dim view As RegistryView = If(IntPtr.Size = 8, RegistryView.Registry64, RegistryView.Registry32)
        ' Only the scope "System" maps to LocalMachine; any other scope reads CurrentUser.
        Dim hive As RegistryHive = If(String.Equals(profile.Scope, "System", StringComparison.OrdinalIgnoreCase), RegistryHive.LocalMachine, RegistryHive.CurrentUser)

        Try
            Using baseKey = RegistryKey.OpenBaseKey(hive, view)
                Using subKey As RegistryKey = baseKey.OpenSubKey("Software\ODBC\ODBC.INI\" & profile.Name, False)
                    If subKey IsNot Nothing Then
                        profile.Driver = Convert.ToString(subKey.GetValue("Driver", String.Empty))
                        profile.Database = GetFirstValue(subKey, "DefaultDir", "Startup")
                    End If
                End Using

                ' Falls back to the name's value under ODBC.Files when ODBC.INI gave no driver file.
                If String.IsNullOrWhiteSpace(profile.Driver) Then
                    Using subKey As RegistryKey = baseKey.OpenSubKey("Software\ODBC\ODBC.Files\", False)
                        If subKey IsNot Nothing Then
                            profile.Driver = Convert.ToString(subKey.GetValue(profile.Name, String.Empty))
                        End If
                    End Using
                End If
            End Using
        Catch
        Finally
            ' Runs even when the registry read throws, so a failed lookup is never retried for
            ' this profile.
            profile.DetailsLoaded = True
        End Try
    End Sub

    Public Shared Function FindDataSource(dataSourceName As String) As ConnectionProfile
        ' Rereads the registry on every call and returns the first case-insensitive name match in
        ' sorted order, or Nothing.
        For Each candidate As ConnectionProfile In LoadSortedDataSources()
            If String.Equals(candidate.Name, dataSourceName, StringComparison.OrdinalIgnoreCase) Then
                LoadDataSourceDetails(candidate)
                Return candidate
            End If
        Next

        Return Nothing
    End Function

    Private Shared Sub AddDataSourcesFromHive(
        hive As RegistryHive,
        view As RegistryView,
        rootPath As String,
        scope As String,
        architecture As String,
        dataSources As Dictionary(Of String, ConnectionProfile))
        Try
            Using baseKey = RegistryKey.OpenBaseKey(hive, view)
                ' Each data source is a value name under ODBC Data Sources; its details are in the
                ' ODBC.INI subkey of the same name.
                Using dataSourcesKey As RegistryKey = baseKey.OpenSubKey(rootPath & "ODBC\ODBC.INI\ODBC Data Sources", False)
                    If dataSourcesKey Is Nothing Then
                        Return
                    End If

                    For Each valueName As String In dataSourcesKey.GetValueNames()
                        If String.IsNullOrWhiteSpace(valueName) Then
                            Continue For
                        End If

                        Dim key As String = valueName
                        ' The dictionary compares case-insensitively, so names differing only in
                        ' case count as duplicates.
                        If dataSources.ContainsKey(key) Then
                            key &= " [" & scope
                        End If

                        dataSources(key) = New ConnectionProfile() With {
                            .Name = valueName,
                            .Scope = scope,
                            .Architecture = architecture,
                            .DetailsLoaded = False
                        }
                    Next
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first non-empty value in the given order; missing or empty values give an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetFirstValue(key As RegistryKey, ParamArray valueNames() As String) As String
        For Each valueName As String In valueNames
            Dim value As String = Convert.ToString(key.GetValue(valueName, String.Empty))
            If value.Length > 0 Then
                Return value
            End If
        Next

        Return String.Empty
    End Function
End Class
