Public Class ProjectInstaller

    ''' <summary>
    ''' Builds the installers that register the service as "RALVEDOR Hub Push Service".
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
