Public Class ServiceStartProgress

    ''' <summary>
    ''' Mark must stay within 0 to 100; a larger Byte makes Value throw.
    ''' </summary>
    Public Sub setPbar(ByVal mark As Byte)

        pbarMain.Value = mark
        pbarMain.Refresh()

    End Sub

    Public Sub setLabel(ByVal str As String)

        lblMain.Text = str
        lblMain.Refresh()

    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        pbarMain.Minimum = 0
        pbarMain.Maximum = 100

    End Sub

End Class
