''' <summary>
''' The designer part installs CymeVio under LocalSystem with automatic start.
''' </summary>
Public Class ProjectInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

End Class
