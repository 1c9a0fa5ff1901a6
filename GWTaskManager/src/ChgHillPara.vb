Public Class ChgHillPara
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run before any control on this form is used.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
