' Builds the receipt page shown after a mail or fax submission, acting as the view for three
' presenters that Init creates. On the first authenticated GET, Load copies the cart and
' submission IDs from the profile. LoadPageData then asks the membership presenter for the user
' and the receipt presenter for the submission. Assigning SubmissionInfo runs DisplayUserInfo,
' which fills the labels. An ad impression is recorded afterwards, and the flag set through
' AdImpression decides whether the page stays or goes to the error page; anonymous requests are
' redirected to login.
Imports System.Web.UI.WebControls
Imports MinoLix.Web.BusinessObjects
Imports MinoLix.Web.Presenters
Imports MinoLix.Web.Views
Imports System.Text
Imports System.Configuration
Imports System.Web.Profile
Imports System.Web


Public Class Obsalia_User_MailFaxReceipt
    Inherits MinoLix.Web.UI.BasePage
    Implements IMembershipView, IReceiptView, IReceiptViewImpression

#Region " Controls "

    Protected WithEvents lblEmailAddress As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblUserInfo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblVehicleTireInfo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblSoccerInfo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblSoccer As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblSubmissionType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents imgBarCode As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblBarCode As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Image4 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lnkPrintPage As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents Image5 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Image6 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblFaxNumber As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPoBox As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblObsaliaPromoNumber As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image3 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Image7 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents btnPromisePlan As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents btnTireSelector As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents btnObsaliaReview As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents HyperLink1 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLink2 As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents HyperLink3 As Global.System.Web.UI.WebControls.HyperLink

#End Region

#Region " Properties and Fields "

    Dim _uploadRootDirectory As String = "~/Upload/Obsalia/"

    ''' <summary>
    ''' Starts at 0 on every request, because each request gets a new page object.
    ''' </summary>
    Dim pageLoadCount As Integer = 0

    Protected ReadOnly Property Profile() As ProfileCommon
        Get
            Return CType(Context.Profile, ProfileCommon)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As System.Web.HttpApplication
        Get
            Return Context.ApplicationInstance
        End Get
    End Property

    Private membershipPresenter As MembershipPresenter
    Private receiptPresenter As ReceiptPresenter

    Private impressionPresenter As ImpressionPresenter

    Private _isExistingUser As Boolean

    Private _userID As String, _soccerLeagueName As String, _cartID As Integer, _submissionID As Integer
    ''' <summary>
    ''' Stays False until something assigns AdImpression, so an impression call that never sets it
    ''' leads to the error redirect in Load and in btnTrackAd_Click.
    ''' </summary>
    Private _isBannerTracked As Boolean
    ''' <summary>
    ''' A Nothing value is ignored, so any UserID already held in the field or ViewState is kept.
    ''' </summary>
    Public WriteOnly Property LoginUserInformation() As UserInformation Implements IMembershipView.LoginUserInformation
        Set(ByVal value As UserInformation)
            If Not value Is Nothing Then
                UserID = value.UserID
            End If
        End Set
    End Property

    Public WriteOnly Property LoginResult() As UserLogin Implements IMembershipView.LoginResult
        Set(ByVal value As UserLogin)
        End Set
    End Property

    Public WriteOnly Property IsExistingUser() As Boolean Implements ISharedView.IsExistingUser
        Set(ByVal value As Boolean)
            _isExistingUser = value
        End Set
    End Property

    ''' <summary>
    ''' Rendering happens inside the setter, so the labels are filled at the moment the submission
    ''' data is assigned, not at a later page stage.
    ''' </summary>
    Public WriteOnly Property SubmissionInfo() As SubmissionInformation Implements IReceiptView.SubmissionInfo
        Set(ByVal value As SubmissionInformation)
            Me.DisplayUserInfo(value)
        End Set
    End Property

#End Region

#Region " View Properties "

    ''' <summary>
    ''' Reads the field first and falls back to ViewState while the field is Nothing or empty. The
    ''' setter writes both, so the value survives postbacks.
    ''' </summary>
    Public Property UserID() As String Implements ISharedView.UserID
        Get
            If _userID = "" Then
                _userID = CType(ViewState("UserID"), String)
            End If
            Return _userID
        End Get
        Set(ByVal value As String)
            _userID = value
            ViewState("UserID") = value
        End Set
    End Property

    Public Property SoccerLeagueName() As String Implements IFormView.SoccerLeagueName
        Get
            If _soccerLeagueName = "" Then
                _soccerLeagueName = CType(ViewState("SoccerLeagueName"), String)
            End If
            Return _soccerLeagueName
        End Get
        Set(ByVal value As String)
            _soccerLeagueName = value
            ViewState("SoccerLeagueName") = value
        End Set
    End Property
    ''' <summary>
    ''' For an Integer field, Nothing means 0, so a cart ID of 0 always re-reads ViewState. If the
    ''' key is missing, CType of Nothing gives 0 again.
    ''' </summary>
    Public Property CartID() As Integer Implements ISharedView.CartID
        Get
            If _cartID = Nothing Then
                _cartID = CType(ViewState("CartID"), Integer)
            End If
            Return _cartID
        End Get
        Set(ByVal value As Integer)
            _cartID = value
            ViewState("CartID") = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same 0-means-unset rule and ViewState fallback as CartID.
    ''' </summary>
    Public Property SubmissionID() As Integer Implements ISharedView.SubmissionID
        Get
            If _submissionID = Nothing Then
                _submissionID = CType(ViewState("SubmissionID"), Integer)
            End If
            Return _submissionID
        End Get
        Set(ByVal value As Integer)
            _submissionID = value
            ViewState("SubmissionID") = value
        End Set
    End Property

#End Region

#Region " Page Event Handlers "

    ''' <summary>
    ''' Records this page's path on the diagnostics context before sending the last server error, so
    ''' the error mail can name the failing page.
    ''' </summary>
    Protected Sub Obsalia_User_MailFaxReceipt_Error(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Error
        Dim objErr As Exception = Server.GetLastError
        MinoLix.Framework.Diagnostics.CurrentContext.PageName = "Obsalia/User/MailFaxReceipt.aspx"
        MinoLix.Framework.Diagnostics.CurrentContext.SendErrorEmail(objErr)
    End Sub

    ''' <summary>
    ''' The presenters receive this page as their view, and they must exist before Load calls
    ''' LoadPageData.
    ''' </summary>
    Protected Sub Obsalia_User_MailFaxReceipt_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.membershipPresenter = New MembershipPresenter(Me)
        Me.receiptPresenter = New ReceiptPresenter(Me)
        Me.impressionPresenter = New ImpressionPresenter(Me)
    End Sub

    Public WriteOnly Property AdImpression() As Boolean Implements IReceiptViewImpression.AdImpression
        Set(ByVal value As Boolean)
            _isBannerTracked = value
        End Set
    End Property

    Protected Sub Obsalia_User_MailFaxReceipt_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The site name is URL-decoded and prefixed directly to the title. For example, a setting
        ' of "My%20Site - " gives the title "My Site - Mail/Fax Submission Receipt".
        Me.Page.Title = Server.UrlDecode(ConfigurationManager.AppSettings("WebSiteName")) & "Mail/Fax Submission Receipt"

        Me.lblFaxNumber.Text = ConfigurationManager.AppSettings("FaxNumber")

        If Request.IsAuthenticated Then

            ' Prints in the browser and returns false, so the link itself never navigates.
            Me.lnkPrintPage.Attributes.Add("onclick", "window.print(); return false;")

            ' Any profile value of 0 or below is stored as 0, and the CartID property then treats
            ' 0 as unset.
            If Profile.CartID > 0 Then
                Me.CartID = Profile.CartID
            Else
                Me.CartID = 0
            End If

            If Profile.SubmissionID > 0 Then
                Me.SubmissionID = Profile.SubmissionID
            Else
                Me.SubmissionID = 0
            End If

            ' Data loads only on the first GET. Postbacks rely on the ViewState-backed properties
            ' and on the controls' own view state.
            If Not Page.IsPostBack Then
                'call the procedure to load the page data
                Me.LoadPageData()
                If pageLoadCount = 0 Then
                    ' The impression is recorded after LoadPageData, and _isBannerTracked is
                    ' checked right after this call. Passing False to Redirect skips the thread
                    ' abort, so the rest of the page lifecycle still runs.
                    Me.impressionPresenter.AddAdImpression(1, Profile.UserName, HttpContext.Current.Request.Url.AbsoluteUri, "ObsaliaReview256x163.jpg", 1, 0)
                    pageLoadCount = 1
                    If Not _isBannerTracked Then
                        HttpContext.Current.Response.Redirect("~/Errors/Default.aspx", False)
                    End If
                End If
            End If

        Else
            ' CompleteRequest follows the non-aborting redirect, so the remaining pipeline events
            ' are skipped and the login redirect is sent.
            HttpContext.Current.Response.Redirect("~/Obsalia/Login.aspx", False)
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If

    End Sub

#End Region

#Region " Methods "

    'Procedure to prep the page with their previous selections. 
    'Retrieves data on user, vehicle and tire choice.
    Protected Sub LoadPageData()

        ' Adds a trace entry holding the page type name and this method's name.
        MinoLix.Framework.Diagnostics.CurrentContext.AddTraceInfo(Me.GetType().Name, "LoadPageData", String.Empty)

        'Call a login object for the existing user members

        Dim obj As New UserLogin
        ' Looks up the logged-in account as an existing user. If the presenter pushes data back
        ' through LoginUserInformation, UserID is set before it is copied below.
        obj.LoginName = Me.Page.User.Identity.Name
        obj.LoginStatus = UserLogin.Status.ExistingUser
        Me.membershipPresenter.GetExistingUserInformation(obj)

        'Call a object for the user infomation         

        Dim Step3V As New Step3Values
        ' Gathers the cart, user and submission IDs from the view properties, then requests the
        ' submission data for the mail/fax method. The resulting SubmissionInfo assignment renders
        ' the page.
        Step3V.CartID = Me.CartID
        Step3V.UserID = Me.UserID
        Step3V.SubmissionID = Me.SubmissionID
        Step3V.CreateUser = Me.Page.User.Identity.Name

        'carry other user profile information 
        Me.receiptPresenter.GetSubmissionData(Step3V, AppGlobal.SubmissionMethod.MailFax, False, 1, 0, String.Empty)

    End Sub

    'Procedure to populate information about the user, vehicle, and tires. 
    Protected Sub DisplayUserInfo(ByVal submissionInfo As SubmissionInformation)
        ' Label.Text is written without encoding, so every user-supplied field is HTML-encoded.
        ' Only the literal "<br />" tags stay as markup.
        Me.lblEmailAddress.Text = HttpUtility.HtmlEncode(submissionInfo.Email)
        Me.lblPoBox.Text = HttpUtility.HtmlEncode(submissionInfo.POBox)

        Dim Info As New StringBuilder()

        'Populate our user info along with address
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.FirstName)).Append(" ").Append(HttpUtility.HtmlEncode(submissionInfo.LastName)).Append("<br />")
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.Address)).Append(" ").Append("<br />")
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.City)).Append(", ").Append(HttpUtility.HtmlEncode(submissionInfo.StProv)).Append(" ").Append(HttpUtility.HtmlEncode(submissionInfo.PostalCode)).Append("<br />")
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.Phone))
        Me.lblUserInfo.Text = Info.ToString

        'Populate our vehicle/tire info
        Info = New StringBuilder()
        ' The vehicle line and the tire line each end in a line break, so the label shows two
        ' rows.
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.VehicleYear)).Append(" ").Append(HttpUtility.HtmlEncode(submissionInfo.VehicleMake)).Append(" ").Append(HttpUtility.HtmlEncode(submissionInfo.VehicleModel)).Append("<br />")
        Info.Append(HttpUtility.HtmlEncode(submissionInfo.TireModel)).Append(" ").Append(HttpUtility.HtmlEncode(submissionInfo.TireSize)).Append("<br />")
        Me.lblVehicleTireInfo.Text = Info.ToString
        Me.lblSubmissionType.Text = HttpUtility.HtmlEncode(submissionInfo.DocumentSubmitMethodType)

        ' The soccer table appears only when the promotion number is exactly "55"; every other
        ' value hides it.
        Me.lblObsaliaPromoNumber.Text = HttpUtility.HtmlEncode(submissionInfo.ObsaliaPromotionNumber)
        'Have to account for soccer rebate
        If submissionInfo.ObsaliaPromotionNumber = "55" Then
            ' The filled-in text is used when either the league name or the rebate code is
            ' non-empty. The missing one simply shows as blank after its caption.
            If Not String.IsNullOrEmpty(submissionInfo.SoccerLeagueName) Or Not String.IsNullOrEmpty(submissionInfo.SoccerRebateCode) Then
                ' Clearing the inline display style removes any display setting the table carries
                ' from the markup, so the table can show.
                Me.tblSoccer.Style("display") = String.Empty
                Me.lblSoccerInfo.Text = "Soccer League Name: " & HttpUtility.HtmlEncode(submissionInfo.SoccerLeagueName) & "<br />" & "Rebate Code: " & HttpUtility.HtmlEncode(submissionInfo.SoccerRebateCode)
            Else
                ' With neither value present, the table is still shown, but only with the captions
                ' and no values.
                Me.tblSoccer.Visible = True
                Me.tblSoccer.Style("display") = String.Empty
                Me.lblSoccerInfo.Text = "Soccer League Name: " + "<br />" + "Rebate Code: "
            End If
        Else
            ' Visible = False stops the table from rendering at all, whatever its display style.
            Me.tblSoccer.Visible = False
            Me.tblSoccer.Style("display") = String.Empty
        End If

        ' SubmissionID is numeric, so it is shown without HTML encoding.
        Me.lblBarCode.Text = "Submission ID: " & submissionInfo.SubmissionID.ToString

        ' The submission ID is kept in session state as a string under "upccode", so later
        ' requests in the same session can read it.
        Session("upccode") = submissionInfo.SubmissionID.ToString

    End Sub

#End Region

    ''' <summary>
    ''' Records an impression with the last two arguments swapped compared with the Load call. The
    ''' outer redirect is chosen only when the AdImpression setter has marked the banner as tracked;
    ''' otherwise the user goes to the error page.
    ''' </summary>
    Protected Sub btnTrackAd_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Me.impressionPresenter.AddAdImpression(1, Profile.UserName, HttpContext.Current.Request.Url.AbsoluteUri, "ObsaliaReview256x163.jpg", 0, 1)
        If _isBannerTracked Then
            HttpContext.Current.Response.Redirect("http://www.tire-brand.example/tirereviews", False)
        Else
            HttpContext.Current.Response.Redirect("~/Errors/Default.aspx", False)
        End If

    End Sub

End Class
