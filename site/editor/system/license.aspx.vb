Imports System
Imports System.IO
Imports Microsoft.VisualBasic

Partial Class editor_system_license
    Inherits System.Web.UI.Page

    ''' <summary>The uploaded license file, in the product's data folder beside its logs.</summary>
    Private Const LicenseFilePath As String = "C:\NinjaAutoprovAppData\NinjaAutoprovLicense.lic"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lbl_Upload.Text = "License file:"
        btn_Load.Text = "Load"
        AddHandler btn_Load.Click, AddressOf btn_Load_Click
        If Not IsPostBack Then ShowLicense()
    End Sub

    Protected Sub btn_Load_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not upl_Upload.HasFile Then
            lbl_licenseInfo.Text = "Please choose a license file to load."
            Return
        End If
        upl_Upload.SaveAs(LicenseFilePath)
        ShowLicense()
    End Sub

    Private Sub ShowLicense()
        ' No File.Exists: under Mono's MONO_IOMAP it misses the file that ReadAllText finds.
        Try
            lbl_licenseInfo.Text = Server.HtmlEncode(File.ReadAllText(LicenseFilePath)).Replace(vbCrLf, vbLf).Replace(vbLf, "<br />")
        Catch ex As IOException
            lbl_licenseInfo.Text = "No license loaded."
        End Try
    End Sub
End Class
