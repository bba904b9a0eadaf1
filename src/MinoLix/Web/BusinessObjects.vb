Imports System.Web.Profile

Namespace MinoLix.Web.BusinessObjects

    Public Class UserInformation
        ''' <summary>
        ''' Filled by MembershipPresenter.GetExistingUserInformation with the member's
        ''' ProviderUserKey converted to text.
        ''' </summary>
        Public Property UserID() As String
    End Class

    Public Class UserLogin
        Public Enum Status
            ExistingUser
        End Enum

        Public Property LoginName() As String
        Public Property LoginStatus() As Status
    End Class

    Public Class Step3Values
        Public Property CartID() As Integer
        Public Property UserID() As String
        Public Property SubmissionID() As Integer
        Public Property CreateUser() As String
    End Class

    ''' <summary>One submission as the receipt shows it; each property is a column of Submissions.</summary>
    Public Class SubmissionInformation
        ''' <summary>
        ''' Property names must equal the selected column names, because GetSubmissionData assigns
        ''' each column to the property of the same name through CallByName. A column that is null
        ''' is skipped, so its property keeps its default of 0 or Nothing.
        ''' </summary>
        Public Property SubmissionID() As Integer
        Public Property Email() As String
        Public Property POBox() As String
        Public Property FirstName() As String
        Public Property LastName() As String
        Public Property Address() As String
        Public Property City() As String
        Public Property StProv() As String
        Public Property PostalCode() As String
        Public Property Phone() As String
        Public Property VehicleYear() As String
        Public Property VehicleMake() As String
        Public Property VehicleModel() As String
        Public Property TireModel() As String
        Public Property TireSize() As String
        Public Property DocumentSubmitMethodType() As String
        Public Property ObsaliaPromotionNumber() As String
        Public Property SoccerLeagueName() As String
        Public Property SoccerRebateCode() As String
    End Class

    Public Class AppGlobal
        Public Enum SubmissionMethod
            MailFax
        End Enum
    End Class

    ''' <summary>The member's profile, as web.config's profile section inherits it.</summary>
    Public Class ProfileCommon
        Inherits ProfileBase

        ''' <summary>
        ''' GetPropertyValue returns the stored object and CInt converts it; a Nothing value
        ''' converts to 0. In the tests each member's profile stores CartID 7.
        ''' </summary>
        Public ReadOnly Property CartID() As Integer
            Get
                Return CInt(Me.GetPropertyValue("CartID"))
            End Get
        End Property

        ''' <summary>
        ''' Read the same way as CartID. The tests store the ID of the Submissions row they insert
        ''' for the member.
        ''' </summary>
        Public ReadOnly Property SubmissionID() As Integer
            Get
                Return CInt(Me.GetPropertyValue("SubmissionID"))
            End Get
        End Property
    End Class

End Namespace
