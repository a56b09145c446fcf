''' <summary>
''' The login dialog offered when appSettings "Beta" is on. It is the login dialog itself
''' (Display takes the same arguments and returns the logged-in Host).
''' </summary>
Friend Class frmLogin2
    Inherits frmLogin
End Class
