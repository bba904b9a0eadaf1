Imports System.Configuration
Imports System.Data.Common
Imports System.Web.Security
Imports MinoLix.Web.BusinessObjects
Imports MinoLix.Web.Views

Namespace MinoLix.Web.Presenters

    ''' <summary>The site's database, opened through the provider its connection string names.</summary>
    Friend Module SiteDatabase

        ''' <summary>
        ''' Reads the connection string named Obsalia and creates the connection through the factory
        ''' for its ProviderName, so the provider comes from configuration. The connection is
        ''' returned already open, and the caller owns and disposes it. If the setting is absent,
        ''' setting is Nothing and the next line throws.
        ''' </summary>
        Public Function Open() As DbConnection
            Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("Obsalia")
            Dim connection As DbConnection = DbProviderFactories.GetFactory(setting.ProviderName).CreateConnection()
            connection.ConnectionString = setting.ConnectionString
            connection.Open()
            Return connection
        End Function

        ''' <summary>A command whose values are passed as the parameters @p0, @p1, ...</summary>
        Public Function NewCommand(ByVal connection As DbConnection, ByVal sql As String, ByVal ParamArray values() As Object) As DbCommand
            Dim command As DbCommand = connection.CreateCommand()
            command.CommandText = sql
            ' Names follow the position in values: three values become @p0, @p1 and @p2, which
            ' must match the SQL text. An empty array adds no parameters.
            For i As Integer = 0 To values.Length - 1
                Dim parameter As DbParameter = command.CreateParameter()
                parameter.ParameterName = "@p" & i
                parameter.Value = values(i)
                command.Parameters.Add(parameter)
            Next
            Return command
        End Function

    End Module

    Public Class MembershipPresenter
        Private ReadOnly view As IMembershipView

        Public Sub New(ByVal view As IMembershipView)
            Me.view = view
        End Sub

        ''' <summary>Hands the member named by the login to the view; Nothing when there is none.</summary>
        Public Sub GetExistingUserInformation(ByVal login As UserLogin)
            ' Membership.GetUser returns Nothing for an unknown name. The If below maps that to a
            ' Nothing view value instead of reading ProviderUserKey from it.
            Dim user As MembershipUser = Membership.GetUser(login.LoginName)
            Me.view.LoginUserInformation = If(user Is Nothing, Nothing, New UserInformation With {.UserID = user.ProviderUserKey.ToString()})
        End Sub
    End Class

    Public Class ReceiptPresenter
        Private ReadOnly view As IReceiptView

        Public Sub New(ByVal view As IReceiptView)
            Me.view = view
        End Sub

        ''' <summary>Hands the member's submission of the given cart to the view, when it exists.</summary>
        Public Sub GetSubmissionData(ByVal values As Step3Values, ByVal method As AppGlobal.SubmissionMethod, ByVal flag As Boolean, ByVal first As Integer, ByVal second As Integer, ByVal text As String)
            ' The connection and the command are both disposed when the Using block ends, even if
            ' the query throws.
            Using connection As DbConnection = SiteDatabase.Open(), command As DbCommand = SiteDatabase.NewCommand(connection,
                "SELECT SubmissionID, Email, POBox, FirstName, LastName, Address, City, StProv, PostalCode, Phone, VehicleYear, VehicleMake, VehicleModel, TireModel, TireSize, DocumentSubmitMethodType, ObsaliaPromotionNumber, SoccerLeagueName, SoccerRebateCode " &
                "FROM Submissions WHERE SubmissionID = @p0 AND UserID = @p1 AND CartID = @p2", values.SubmissionID, values.UserID, values.CartID)
                Using reader As DbDataReader = command.ExecuteReader()
                    ' Only the first row is read. When no row matches, SubmissionInfo is never
                    ' set, so the view keeps whatever it had.
                    If reader.Read() Then
                        Dim info As New SubmissionInformation
                        For i As Integer = 0 To reader.FieldCount - 1
                            ' Null columns are skipped, so a property never receives DBNull. For
                            ' example, a row with City 'Springfield' and Address null sets City
                            ' and leaves Address Nothing.
                            If Not reader.IsDBNull(i) Then CallByName(info, reader.GetName(i), CallType.Let, reader(i))
                        Next
                        Me.view.SubmissionInfo = info
                    End If
                End Using
            End Using
        End Sub
    End Class

    Public Class ImpressionPresenter
        Private ReadOnly view As IReceiptViewImpression

        Public Sub New(ByVal view As IReceiptViewImpression)
            Me.view = view
        End Sub

        ''' <summary>Stores one record of an ad's views and clicks; the view learns whether it was stored.</summary>
        Public Sub AddAdImpression(ByVal adID As Short, ByVal userName As String, ByVal pageUrl As String, ByVal imageName As String, ByVal views As Integer, ByVal clicks As Integer)
            ' Only DbException is caught, as when a trigger aborts the insert, and it turns into
            ' AdImpression False. Any other exception propagates to the caller.
            Try
                Using connection As DbConnection = SiteDatabase.Open(), command As DbCommand = SiteDatabase.NewCommand(connection,
                    "INSERT INTO AdImpressions (AdID, UserName, PageUrl, ImageName, Views, Clicks) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                    adID, userName, pageUrl, imageName, views, clicks)
                    command.ExecuteNonQuery()
                End Using
                ' Reached only after ExecuteNonQuery returned without throwing.
                Me.view.AdImpression = True
            Catch ex As DbException
                Me.view.AdImpression = False
            End Try
        End Sub
    End Class

End Namespace
