Imports System.Windows.Forms

Public Interface iGetForm
    Function GetForm(ByVal sName As String) As Form

    ''' <summary>
    ''' When callers omit bShow, it is passed as True.
    ''' </summary>
    Function GetMenuForm(sName As String, Optional bShow As Boolean = True) As Form


End Interface
