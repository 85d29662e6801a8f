''' <summary>
''' Declares contracts only, with no implementation: looking up forms by name, user login and
''' permission checks with warehouse restrictions and upkeep of menu security entries, and objects
''' that carry a document ID.
''' </summary>
Public Interface iGetForm
    ''' <summary>
    ''' Callers that omit bShow pass True.
    ''' </summary>
    Function GetMenuForm(ByVal sName As String, Optional bShow As Boolean = True) As Form
    Function GetForm(ByVal sName As String) As Form
End Interface
Public Interface ISecurityInterface
    ''' <summary>
    ''' All properties here are ReadOnly, so callers only read security state.
    ''' </summary>
    ReadOnly Property UserID As Long
    ReadOnly Property IsSuperUser As Boolean
    ReadOnly Property RestrictedWarehousesList As List(Of Long)
    ReadOnly Property RestrictToWarehouses As Boolean
    Function FunctionExists(sName As String) As Boolean
    Function Permission(sName As String) As Boolean
    Function Login(sUsername As String, sPassword As String, bSSO As Boolean) As Boolean
    Sub LoadPermissionsOfUser(lUserID As Long)


    Function CheckUserIsSuperuser(ByVal lUserID As Long, Optional sUserName As String = "") As Boolean
    Function CheckUserIsActive(lUserID As Long) As Boolean

    Sub Refresh()
    Function ChangePassword() As Form

    Function RemoveNodeSecurity(ByVal ndeCurrent As ICS_DX_TreeList.ICS_DX_TreeListNode) As Boolean

    Function RemoveMenuSecurity(sCode As String) As Boolean

    ''' <summary>
    ''' Takes the whole tree list rather than one node, unlike RemoveNodeSecurity.
    ''' </summary>
    Function AddSelectedNodeSecurity(ByVal tlMenu As ICS_DX_TreeList.ICS_DX_TreeList, ByVal eMenuItemType As ICS_Enums.enumICSMenuItemType) As Boolean

    Function AddMenuSecurity(ByVal sCode As String, ByVal sDescription As String, ByVal sParentCode As String, ByVal eType As ICS_Enums.enumFunctionType, Optional sNotes As String = "") As Boolean

    Sub UpdatePasswords()

    ''' <summary>
    ''' Takes both the existing and the new code.
    ''' </summary>
    Function UpdateMultipleMenuSecurityItems(ByVal sExistingCode As String, ByVal sNewCode As String, ByVal sDescription As String, ByVal eType As ICS_Enums.enumFunctionType, Optional sNotes As String = "") As Boolean


End Interface
Public Interface IDocumentID
    ''' <summary>
    ''' Read-write, unlike the ReadOnly security properties.
    ''' </summary>
    Property DocumentID As Long
End Interface
