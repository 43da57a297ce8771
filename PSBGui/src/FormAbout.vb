' About dialog that centers itself over its parent on load. When the link label is clicked, it
' marks the link visited and opens the web address through the shell, reporting any failure
' through FormMain.ErrorMessage.
Partial Public Class FormAbout

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Private Sub FormAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CenterToParent()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            LinkLabel1.LinkVisited = True
            System.Diagnostics.Process.Start("http://www.RALVAVAN.com")
        Catch ex As Exception
            FormMain.ErrorMessage("FormAbout", "Unable to open link.")
        End Try
    End Sub
End Class
