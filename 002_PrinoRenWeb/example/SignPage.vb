Imports System.Web.UI.WebControls
Imports PrinoRen.Web.UI

''' <summary>
''' The example page: the query chooses the provider (?provider=PKCS7) and the comparison (?mode=dynamic).
''' </summary>
Public Class SignPage
    Inherits System.Web.UI.Page

    Protected SignPanel1 As SignPanel
    Protected SignButton As Button
    Protected Result As Label

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ' The query values are compared exactly, and any other value or a missing key leaves the
        ' panel's own provider and comparison setting in place; both are set before MyBase.OnInit
        ' runs.
        If Request.QueryString("provider") = "PKCS7" Then SignPanel1.CryptoProvider = Providers.PKCS7
        If Request.QueryString("mode") = "dynamic" Then SignPanel1.DataComparaisonMethode = DataComparaisonMethodes.Dynamic
        AddHandler SignButton.Click, Sub() SignPanel1.Sign()
        ' The label text ends in verify()'s True or False, and SignPanelTests compares the whole
        ' string against "Signature verified: True" or "…False".
        AddHandler SignPanel1.AfterSigned, Sub() Result.Text = "Signature verified: " & SignPanel1.verify().ToString()
        MyBase.OnInit(e)
    End Sub
End Class
