Imports System.Reflection

Public Class AboutForm

    Private Sub AboutForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim asm As [Assembly] = [Assembly].GetEntryAssembly()
        Dim name As AssemblyName = asm.GetName()
        Dim versionStr As String = name.Version.ToString(3)
        ' Indexing (0) requires each attribute to be declared on the assembly; an empty array
        ' would throw here.
        Dim progName As String = DirectCast(asm.GetCustomAttributes(GetType(AssemblyProductAttribute), False)(0), AssemblyProductAttribute).Product
        Dim copyStr As String = DirectCast(asm.GetCustomAttributes(GetType(AssemblyCopyrightAttribute), False)(0), AssemblyCopyrightAttribute).Copyright
        Dim descr As String = DirectCast(asm.GetCustomAttributes(GetType(AssemblyDescriptionAttribute), False)(0), AssemblyDescriptionAttribute).Description

        lblSoftwareName.Text = progName & " " & versionStr
        lblCopy.Text = copyStr
        SupportLinkLabel.Text = "http://support.example/"

        ' Offsets by the picture's own size so its bottom-right edge meets the client area's
        ' bottom-right corner.
        PictureBox1.Location = New Point(Me.ClientRectangle.Width - PictureBox1.Width, Me.ClientRectangle.Height - PictureBox1.Height)

    End Sub

    Private Sub SupportLinkLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SupportLinkLabel.Click
        SupportLinkLabel.LinkVisited = True

        Try
            System.Diagnostics.Process.Start(SupportLinkLabel.Text)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Click
        Try
            ' Relies on the link text set during Load.
            System.Diagnostics.Process.Start(SupportLinkLabel.Text)
        Catch ex As Exception
        End Try
    End Sub
End Class
