''' <summary>
''' A caller's page, behind Host.aspx: its own code uses the control and writes what it sees of it
''' after the page. With ?set=1 in the address it clears the control and sets its properties.
''' </summary>
Public Class HostPage
    Inherits Page

    Private clicks As Integer

    Private ReadOnly Property Zip As Global.EzZipCode.EzZipCode
        Get
            Return FindControl("Zip")
        End Get
    End Property

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        AddHandler Zip.ButtonClicked, Sub() clicks += 1
        If Request.QueryString("set") IsNot Nothing Then
            Zip.Clear()
            Zip.ZipCode1 = "060"
            Zip.ZipCode2 = "0001"
            Zip.Address1 = "北海道"
            Zip.Address2 = "札幌市中央区"
            Zip.Address3 = "北一条西"
            Zip.Address4 = "1-1"
        End If
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        MyBase.Render(writer)
        writer.Write("<p>clicks={0} read={1}|{2}|{3}|{4}|{5}|{6}|{7}</p>", clicks, Zip.ZipCode1, Zip.ZipCode2,
                     Zip.Address1, Zip.Address2, Zip.Address3, Zip.Address4, Zip.Version)
    End Sub
End Class
