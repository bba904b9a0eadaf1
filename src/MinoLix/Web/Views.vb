Imports MinoLix.Web.BusinessObjects

Namespace MinoLix.Web.Views

    ''' <summary>
    ''' Members shared by the membership and receipt views. IsExistingUser is write-only, so
    ''' presenters can set it but never read it back.
    ''' </summary>
    Public Interface ISharedView
        Property UserID() As String
        Property CartID() As Integer
        Property SubmissionID() As Integer
        WriteOnly Property IsExistingUser() As Boolean
    End Interface

    Public Interface IFormView
        Property SoccerLeagueName() As String
    End Interface

    Public Interface IMembershipView
        Inherits ISharedView
        WriteOnly Property LoginUserInformation() As UserInformation
        WriteOnly Property LoginResult() As UserLogin
    End Interface

    Public Interface IReceiptView
        Inherits ISharedView, IFormView
        ''' <summary>
        ''' Set by ReceiptPresenter.GetSubmissionData only when a matching submission row exists.
        ''' </summary>
        WriteOnly Property SubmissionInfo() As SubmissionInformation
    End Interface

    Public Interface IReceiptViewImpression
        ''' <summary>
        ''' True after the insert succeeds, False when it raised a DbException.
        ''' </summary>
        WriteOnly Property AdImpression() As Boolean
    End Interface

End Namespace
