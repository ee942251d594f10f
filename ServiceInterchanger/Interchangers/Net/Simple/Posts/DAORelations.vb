Namespace Interchangers.Net.Simple.Posts

    ''' <summary>
    ''' Walks AssessmentUser from a posted Assessment: link rows whose AssessmentID equals its ID,
    ''' then the Users whose ID equals each link's UserID; the first string is used as a column name
    ''' and the second is read with GetField, so both must name fields of AssessmentUser.
    ''' </summary>
    Public Class DAOReadAssessmentUsers
        Inherits DAOReadRelationInterchanger(Of Assessment, AssessmentUser, User)
        Public Sub New()
            MyBase.New("AssessmentID", "UserID")
        End Sub
    End Class

    ''' <summary>
    ''' The assessments of a posted user; without a posted user those of winuser.
    ''' </summary>
    Public Class DAOReadUserAssessments
        Inherits DAOReadRelationInterchanger(Of User, AssessmentUser, Assessment)
        Public Sub New()
            MyBase.New("UserID", "AssessmentID")
        End Sub

        ''' <summary>
        ''' With a request body the posted User's ID is used; without one the User whose WinLogin
        ''' equals winuser is looked up in the link handler's transaction, and an unknown login
        ''' gives Guid.Empty, which Process answers with an empty list instead of an error.
        ''' </summary>
        Protected Overrides Function FromID(poContext As HttpListenerContext, poHandler As MSSQLDataHandler(Of AssessmentUser)) As Guid
            If poContext.Request.HasEntityBody Then Return MyBase.FromID(poContext, poHandler)
            Dim loUser As User = JoinData(Of User)(poHandler).SelectObjects(WhereQuery("WinLogin", WinUser(poContext))).FirstOrDefault
            If loUser Is Nothing Then Return Guid.Empty
            Return loUser.ID
        End Function
    End Class

    Public Class DAOReadUsergroupAssessments
        Inherits DAOReadRelationInterchanger(Of Usergroup, AssessmentUser, Assessment)
        Public Sub New()
            MyBase.New("UsergroupID", "AssessmentID")
        End Sub
    End Class

    ''' <summary>
    ''' This class and DAOReadVendortemplateUsers walk the same VendortemplateUser table in opposite
    ''' directions by swapping the two column names; the usergroup pair below does the same with
    ''' UsergroupUser.
    ''' </summary>
    Public Class DAOReadUserVendortemplates
        Inherits DAOReadRelationInterchanger(Of User, VendortemplateUser, Vendortemplate)
        Public Sub New()
            MyBase.New("UserID", "VendortemplateID")
        End Sub
    End Class

    Public Class DAOReadVendortemplateUsers
        Inherits DAOReadRelationInterchanger(Of Vendortemplate, VendortemplateUser, User)
        Public Sub New()
            MyBase.New("VendortemplateID", "UserID")
        End Sub
    End Class

    Public Class DAOReadUserUserGroups
        Inherits DAOReadRelationInterchanger(Of User, UsergroupUser, Usergroup)
        Public Sub New()
            MyBase.New("UserID", "UsergroupID")
        End Sub
    End Class

    Public Class DAOReadUsergroupUsers
        Inherits DAOReadRelationInterchanger(Of Usergroup, UsergroupUser, User)
        Public Sub New()
            MyBase.New("UsergroupID", "UserID")
        End Sub
    End Class

End Namespace
