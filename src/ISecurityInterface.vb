Imports System.Windows.Forms
Imports DevExpress.XtraBars.Navigation
Imports LANTAVIA_DX_TreeList
Imports LANTAVIA.Enums
Imports System.Collections.Generic


Public Interface ISecurityInterface


    Function FunctionExists(sName As String) As Boolean
    Function Permission(sName As String) As Boolean
    ''' <summary>
    ''' bSSO tells the implementer whether the login is single sign-on, alongside the username and
    ''' password.
    ''' </summary>
    Function Login(sUsername As String, sPassword As String, bSSO As Boolean) As Boolean

    ReadOnly Property UserID As Long

    ''' <summary>
    ''' IsSuperUser reports on the current user, while CheckUserIsSuperuser takes any user ID.
    ''' </summary>
    ReadOnly Property IsSuperUser() As Boolean

    ReadOnly Property RestrictedWarehousesList As List(Of Long)
    ReadOnly Property RestrictToWarehouses() As Boolean


    Sub LoadPermissionsOfUser(lUserID As Long)
    ''' <summary>
    ''' sUserName defaults to an empty string when omitted.
    ''' </summary>
    Function CheckUserIsSuperuser(lUserID As Long, Optional sUserName As String = "") As Boolean
    Function CheckUserIsActive(lUserID As Long) As Boolean

    Sub Refresh()
    Function ChangePassword() As Form

    ''' <summary>
    ''' This overload takes a LANTAVIA tree list node. The one below takes a DevExpress accordion
    ''' element, so each menu control type has its own version.
    ''' </summary>
    Function RemoveNodeSecurity(ndeCurrent As LANTAVIA_DX_TreeListNode) As Boolean
    Function RemoveNodeSecurity(ndeCurrent As AccordionControlElement) As Boolean
    Function RemoveMenuSecurity(sCode As String) As Boolean
    ''' <summary>
    ''' AddSelectedNodeSecurity is overloaded the same way, for a tree list or an accordion element,
    ''' and both take a menu item type.
    ''' </summary>
    Function AddSelectedNodeSecurity(tlMenu As LANTAVIA_DX_TreeList, eMenuItemType As enumLANTAVIAMenuItemType) As Boolean
    Function AddSelectedNodeSecurity(tlMenu As AccordionControlElement, eMenuItemType As enumLANTAVIAMenuItemType) As Boolean

    ''' <summary>
    ''' The entry is identified by its code and placed under sParentCode. Notes default to an empty
    ''' string.
    ''' </summary>
    Function AddMenuSecurity(sCode As String, sDescription As String, sParentCode As String, eType As enumFunctionType, Optional sNotes As String = "") As Boolean

    Sub UpdatePasswords()


    ''' <summary>
    ''' Takes both the existing code and the new code, so an entry can be renamed along with its
    ''' description and type.
    ''' </summary>
    Function UpdateMultipleMenuSecurityItems(sExistingCode As String, sNewCode As String, sDescription As String, eType As enumFunctionType, Optional sNotes As String = "") As Boolean
End Interface
