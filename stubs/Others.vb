' Plain stand-ins for two outside parts that the control only creates: the security policy of the
' maker's Secure library (it holds the values it is made with) and MahApps.Metro's DropDownButton
' (not served by the registry, and WPF does not run here).
Namespace Secure.[Interface]
    Public Class SecurityPolicy
        Public ReadOnly Property UserId As Integer
        Public ReadOnly Property Application As String
        Public ReadOnly Property CanRead As Boolean
        Public ReadOnly Property CanWrite As Boolean
        Public ReadOnly Property Level As Integer
        Public ReadOnly Property Key As String
        Public ReadOnly Property Rights As Object

        Public Sub New(userIdValue As Integer, applicationName As String, read As Boolean, write As Boolean, levelValue As Integer, keyValue As String, rightsValue As Object)
            UserId = userIdValue
            Application = applicationName
            CanRead = read
            CanWrite = write
            Level = levelValue
            Key = keyValue
            Rights = rightsValue
        End Sub
    End Class
End Namespace

Namespace MahApps.Metro.Controls
    Public Class DropDownButton
    End Class
End Namespace
