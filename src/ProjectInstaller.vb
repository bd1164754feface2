Public Class ProjectInstaller

    ''' <summary>
    ''' InitializeComponent registers the LocalSystem service installers. Without it, the service is
    ''' not installed.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add initialization code after the call to InitializeComponent

    End Sub

End Class
