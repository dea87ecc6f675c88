Option Strict On
Option Explicit On

Imports System.IO

Friend NotInheritable Class ConnectionProfile
    Public Property Name As String = String.Empty
    Public Property Driver As String = String.Empty
    Public Property Database As String = String.Empty
    Public Property Scope As String = String.Empty
    Public Property Architecture As String = String.Empty
    Public Property DetailsLoaded As Boolean

    Public ReadOnly Property DriverDisplayName As String
        Get
            If String.IsNullOrWhiteSpace(Driver) Then
                Return String.Empty
            End If

            ' Invalid path characters make GetFileNameWithoutExtension throw, and the catch falls
            ' back to the raw Driver text. "C:\Drivers\odbcx.dll" shows as "odbcx".
            Try
                Dim fileName As String = Path.GetFileNameWithoutExtension(Driver)
                If Not String.IsNullOrWhiteSpace(fileName) Then
                    Return fileName
                End If
            Catch
            End Try

            Return Driver
        End Get
    End Property

    ''' <summary>
    ''' List controls display this text by default. Blank parts drop out, so Name "Sales", Scope
    ''' "User" and that driver give "Sales [User] - odbcx".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim scopeText As String = If(String.IsNullOrWhiteSpace(Scope), String.Empty, " [" & Scope & "]")
        Dim driverText As String = If(String.IsNullOrWhiteSpace(DriverDisplayName), String.Empty, " - " & DriverDisplayName)

        Return Name & scopeText & driverText
    End Function
End Class
