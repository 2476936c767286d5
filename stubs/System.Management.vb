' Stand-in for WMI (System.Management), whose ManagementObjectSearcher.Get throws
' NotImplementedException under Mono. It holds only the members InstallAddIn calls and answers
' the one query it makes, "Select Name from Win32_OperatingSystem", from the running system.
Namespace Global.System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly queryString As String

        Public Sub New(ByVal queryString As String)
            Me.queryString = queryString
        End Sub

        ''' <summary>
        ''' One object for a query of Win32_OperatingSystem, none for any other class.
        ''' </summary>
        Public Function [Get]() As ManagementObject()
            If Not queryString.ToLower.Contains("from win32_operatingsystem") Then Return New ManagementObject() {}
            Return New ManagementObject() {New ManagementObject(Environment.OSVersion.VersionString)}
        End Function
    End Class

    Public Class ManagementObject
        Private ReadOnly osName As String

        Public Sub New(ByVal osName As String)
            Me.osName = osName
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If propertyName.ToLower = "name" Then Return osName
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
