Imports System
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Drawing
Imports PrinoRen.Common
Imports System.IO


Namespace UI

    ''' <summary>
    ''' Panel whose rendered content can be signed by the client and verified by the server.
    ''' </summary>
    <ToolboxData("<{0}:SignPanel runat=""server"" CryptoProvider=""XMLDSIG""></{0}:SignPanel>")> _
    <ToolboxBitmap(GetType(SignPanel), "SignPanel.ico")> _
    Public Class SignPanel
        Inherits Panel
        Implements IPostBackEventHandler

#Region "Fields and constants"
        ''' <summary>
        ''' Id of the control that contain the web page converted in MHT.
        ''' </summary>
        Private _contentMhtControlName As String = "__PrinoRen.Web.MhtContent"

        ''' <summary>
        ''' Id of the control that contain the pcks7 signed web page (by the client).
        ''' </summary>
        Private _signedContentControlName As String = "__PrinoRen.Web.SignedContent"

        ''' <summary>
        ''' Id of the control that contain the client signing certificate.
        ''' </summary>
        Private _certContentControlName As String = "__PrinoRen.Web.Cert"

        ''' <summary>
        ''' The key to use with RegisterClientScript() or RegisterClientScriptBlock();
        ''' </summary>
        Private _scriptKey As String = "Scripts"


        Private _startupScriptKey As String = "Startup"

        Private _varsScriptKey As String = "Vars"

        Private _doSign As Boolean = False

#End Region

#Region "Properties"
        ''' <summary>
        ''' Current session scope content.
        ''' </summary>
        Private Property _sessionContent() As String
            Get
                Return Context.Session("__PrinoRen.Web.SessionMhtContent")
            End Get
            Set(ByVal value As String)
                Context.Session("__PrinoRen.Web.SessionMhtContent") = value
            End Set
        End Property

        ''' <summary>
        ''' Specifie the signing provider
        ''' </summary>
        Dim _cryptoProvider As Providers
        <Description("Specifie the signing provider")> _
        <Category("Cryptography")> _
        <Browsable(True)> _
        <DefaultValue(Providers.XMLDSIG)> _
        Public Property CryptoProvider() As Providers
            Get
                Return _cryptoProvider
            End Get
            Set(ByVal value As Providers)
                _cryptoProvider = value
            End Set
        End Property

        ''' <summary>
        ''' Libelle of the crypto providers folder path on server side.
        ''' </summary>
        Dim _cryptoProvidersFolderPath As String
        <Browsable(False)> _
        Public Property CryptoProvidersFolderPath() As String
            Get
                If _cryptoProvidersFolderPath = "" Then

                    Try
                        Return Context.Server.MapPath("~") + "\bin"
                    Catch ex As Exception
                        Return ""
                    End Try

                Else
                    Return _cryptoProvidersFolderPath
                End If

            End Get
            Set(ByVal value As String)
                _cryptoProvidersFolderPath = value
            End Set
        End Property

        ''' <summary>
        ''' Libelle of the crypto providers folder path on client side.
        ''' </summary>
        Dim _clientCryptoProviderFolderPath As String

        <Browsable(False)> _
        Public Property ClientCryptoProvidersFolderPath() As String
            Get
                Return _clientCryptoProviderFolderPath
            End Get
            Set(ByVal value As String)
                _clientCryptoProviderFolderPath = value
            End Set
        End Property

        ''' <summary>
        ''' Auto postBack after sign.
        ''' </summary>
        Dim _autoPostBack As Boolean
        <Description("Auto postBack after sign.")> _
        <Category("Cryptography")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property AutoPostBack() As Boolean
            Get
                Return _autoPostBack
            End Get
            Set(ByVal value As Boolean)
                _autoPostBack = value
            End Set
        End Property

        ''' <summary>
        ''' Clear pin code before sign.
        ''' </summary>
        Dim _clearPinCode As Boolean
        <Description("Clear pin code before sign.")> _
        <Category("Cryptography")> _
        <Browsable(True)> _
        <DefaultValue(True)> _
        Public Property ClearPinCode() As Boolean
            Get
                Return _clearPinCode
            End Get
            Set(ByVal value As Boolean)
                _clearPinCode = value
            End Set
        End Property

        ''' <summary>
        ''' Enable ajax callback (after sign).
        ''' </summary>
        Dim _enableCallBack As Boolean = False
        <Description("Enable ajax callback (after sign).")> _
        <Category("Cryptography")> _
        <Browsable(True)> _
        <DefaultValue(False)> _
        Public ReadOnly Property EnableCallback() As Boolean
            Get
                Return _enableCallBack
            End Get

        End Property

        ''' <summary>
        ''' Specifie the methode used to compare the client signed content and the content rendered by the server.
        ''' </summary>
        Dim _dataComparaisonMethode As DataComparaisonMethodes
        <Description("Specifie the methode used to compare the client signed content and the content rendered by the server.")> _
        <Category("Cryptography")> _
        <Browsable(True)> _
        <DefaultValue(DataComparaisonMethodes.Static)> _
        Public Property DataComparaisonMethode() As DataComparaisonMethodes
            Get
                Return _dataComparaisonMethode
            End Get
            Set(ByVal value As DataComparaisonMethodes)
                _dataComparaisonMethode = value
            End Set
        End Property

        ''' <summary>
        ''' The signed object.
        ''' </summary>
        Dim _signedObject As CryptoSignedObject(Of Byte())
        <Browsable(False)> _
        Public ReadOnly Property SignedObject() As CryptoSignedObject(Of Byte())
            Get
                Return _signedObject
            End Get
        End Property

        ''' <summary>
        ''' The pkcs7 signed content.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property SignedContentFromClient() As String
            Get
                Return Context.Request.Form(_signedContentControlName)
            End Get
        End Property

        ''' <summary>
        ''' Specifie the client methode to call on error in the signature process.
        ''' </summary>
        Dim _onClientError As String
        <DefaultValue("")> _
        <Browsable(True)> _
        <Category("Cryptography")> _
        <Description("Specifie the client methode to call on error in the signature process.")> _
        Public Property OnClientError() As String
            Get
                Return _onClientError
            End Get
            Set(ByVal value As String)
                _onClientError = value
            End Set
        End Property

#End Region

#Region "Methodes"


        ''' <summary>
        ''' Call the client side sign function.
        ''' </summary>
        Public Sub Sign()
            _doSign = True
        End Sub

        ''' <summary>
        ''' Verify the signed object and the sign.
        ''' </summary>
        Public Function verify() As Boolean
            Return verify(True, True)
        End Function

        ''' <summary>
        ''' Verify the signed object and the sign.
        ''' </summary>
        Public Function verify(ByVal checkCRL As Boolean) As Boolean
            Return verify(checkCRL, True)
        End Function

        ''' <summary>
        ''' Verify the signed object and the sign.
        ''' </summary>
        Public Function verify(ByVal checkCRL As Boolean, ByVal CheckTrustChain As Boolean) As Boolean

            Dim content() As Byte = System.Text.Encoding.UTF8.GetBytes(SignedContentFromClient)
            Dim vp As New VerifyParameters()
            vp.checkCRL = checkCRL
            vp.CheckTrustChain = CheckTrustChain

            Try
                _signedObject = Utils.ProvidersHelper.verify(content, vp, CryptoProvidersFolderPath)
            Catch ex As SignatureValidationException
            End Try


            If Not SignedObject Is Nothing Then

                ' Check if the original content of the pkcs7 (sent by the client) is equal to the original content 
                ' calculated on the server.
                If String.Equals(System.Text.Encoding.UTF8.GetString(SignedObject.ContentInfo.originalContent), _sessionContent) Then
                    Return True
                Else
                    ' The client signed content is not equal to the server calculated original content.
                    _signedObject = Nothing
                    Return False
                End If
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New()
            ' Set default values
            CryptoProvidersFolderPath = ""
            ClientCryptoProvidersFolderPath = "Plugins"
            CryptoProvider = Web.Providers.XMLDSIG
            AutoPostBack = True
            _enableCallBack = False
            DataComparaisonMethode = DataComparaisonMethodes.Static
            ClearPinCode = True
        End Sub

#Region "Render events"
        ''' <summary>
        ''' Event raised by the control on prerender.
        ''' </summary>
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)

            If Not DesignMode Then

                ' Compute the postback script if AutoPostBack is set to true.
                Dim postBackScript As String = ""
                If AutoPostBack Then
                    postBackScript = Page.ClientScript.GetPostBackEventReference(Me, "signed")
                End If

                ' Register variables and methodes declaration script.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), _varsScriptKey, String.Format(My.Resources.Resources.variablesDeclaration, _
                                                                                       _contentMhtControlName, _
                                                                                       _signedContentControlName, _
                                                                                       CInt(CryptoProvider), _
                                                                                       ClientCryptoProvidersFolderPath, _
                                                                                       postBackScript, _
                                                                                       OnClientError, _
                                                                                       ClearPinCode.ToString().ToLower(), _
                                                                                       _certContentControlName), True)

                ' Register scipt
                If Not Page.ClientScript.IsClientScriptBlockRegistered(_scriptKey) Then
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), _scriptKey, My.Resources.Resources.Scripts, True)
                End If

            End If

            MyBase.OnPreRender(e)
        End Sub

        ''' <summary>
        ''' Render the mhtContent content.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)

            If DesignMode Then
                MyBase.Render(writer)
            Else
                ' Using a StringWriter for the inner render.
                Dim strRW As New StringWriter()
                Dim innerHtmlWriter As New HtmlTextWriter(strRW)

                ' Render the inner content in the StringWriter.
                MyBase.Render(innerHtmlWriter)

                innerHtmlWriter.Flush()

                ' Default rendering of the page :
                ' The client content signed by the client is the content rendered the first time.
                ' The signed content is compared to the last rendered content.
                If DataComparaisonMethode = DataComparaisonMethodes.Dynamic And _doSign Or (DataComparaisonMethode = DataComparaisonMethodes.Static AndAlso Not Page.IsPostBack AndAlso Not Page.IsCallback) Then
                    ' Convert the web control html content into a mht string.
                    Dim html As String = strRW.ToString()
                    Dim mhtContent As String = Web.Mht.convertWebControlToMHTString(html, Context.Server.MapPath("."), Page.Response.Charset)

                    _sessionContent = mhtContent

                    ' Register Mht content into the page.
                    Page.ClientScript.RegisterHiddenField(_contentMhtControlName, mhtContent)
                Else
                    ' On postBack and Callback, this control reuses the posted content.
                    Page.ClientScript.RegisterHiddenField(_contentMhtControlName, Context.Request.Form(_contentMhtControlName))
                End If

                ' Register hidden field for signed content.
                Page.ClientScript.RegisterHiddenField(_signedContentControlName, Context.Request.Form(_signedContentControlName))

                ' Register hidden field for certificate content.
                Page.ClientScript.RegisterHiddenField(_certContentControlName, Context.Request.Form(_certContentControlName))

                ' Call the clinet side sign methode if necessary.
                If _doSign Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), _startupScriptKey, "sign();", True)
                Else ' Send an empty string to reset the startup script
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), _startupScriptKey, "", True)
                End If
                _doSign = False

                writer.Write(strRW.ToString())
            End If

        End Sub
#End Region
#End Region

#Region "Events"
        <Category("Cryptography")> _
        <Description("After signing by the client, raised only if AutoPostback set to true")> _
        Public Event AfterSigned(ByVal sender As Object, ByVal e As AfterSignedEventArgs)

#End Region

#Region "IPostBackEventHandler interface implementation"
        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements System.Web.UI.IPostBackEventHandler.RaisePostBackEvent
            If eventArgument = "signed" Then
                RaiseEvent AfterSigned(Me, New AfterSignedEventArgs)
            End If
        End Sub
#End Region


        ''' <summary>
        ''' Check if the current session client support ajax callback.
        ''' </summary>
        ''' <returns>boolean</returns>
        Private Function supportsCallback() As Boolean

            Return Context.Request.Browser.SupportsCallback

        End Function


    End Class

End Namespace
