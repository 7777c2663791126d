''' <summary>
''' Stands for the COM message filter the program registers while it drives Word and Excel, so
''' that their "busy" answers are retried. There is no COM on this platform, so there is nothing to
''' register: both calls do nothing.
''' </summary>
Public Class MessageFilter

    Public Shared Sub Register()
    End Sub

    Public Shared Sub Revoke()
    End Sub

End Class
