' Writes and reads single registry values under a root hive picked by a RegistryHive argument, and
' reports any exception to the shared Handler instead of throwing it. Both public methods choose
' the hive the same way and fall back to HKEY_CURRENT_USER for hives they do not list. Each then
' opens the subkey, acts on one value and closes the key. Callers can tell success from failure
' only by the returned Boolean or the returned string.
Option Explicit On
Option Strict On

Imports Microsoft.Win32

Public Class clsRegistry
       ''' <summary>
       ''' Handler given at construction; every catch block below calls it, so it must be set before
       ''' either public method can fail.
       ''' </summary>
       Private _chlHandler As Handler

       Public Sub New(ByRef chlHandler As Handler)
           Try
               _chlHandler = chlHandler
           Catch ex As Exception

           End Try
       End Sub

       ''' <summary>
       ''' Opens the subkey for writing and creates it when it is absent, then sets the value;
       ''' CreateSubKey also builds any missing intermediate keys in the path.
       ''' </summary>
       Public Function WriteToRegistry(rhvParentKeyHive As RegistryHive,
                                       sSubKeyName As String, sValueName As String, Value As Object) As Boolean

		Try
               Dim oReg, oSubkey As RegistryKey

               'default the initial key to 'CurrentUser'
               oReg = Registry.CurrentUser

               ' Hives not listed here, such as DynData, keep the CurrentUser default set just
               ' above.
               Select Case rhvParentKeyHive
                   'determine what is the actual root parent key
                   'default will be HKey_Current_User
                   Case RegistryHive.ClassesRoot
                       oReg = Registry.ClassesRoot

                   Case RegistryHive.CurrentConfig
                       oReg = Registry.CurrentConfig

                   Case RegistryHive.CurrentUser
                       oReg = Registry.CurrentUser

                   Case RegistryHive.LocalMachine
                       oReg = Registry.LocalMachine

                   Case RegistryHive.PerformanceData
                       oReg = Registry.PerformanceData

                   Case RegistryHive.Users
                       oReg = Registry.Users

               End Select

               'attempt to open the SubKey
               oSubkey = oReg.OpenSubKey(sSubKeyName, True)

               'Check to see if SubKey was successfully opened
               If IsNothing(oSubkey) Then
                   'create the SubKey if it doesn't exist
                   oSubkey = oReg.CreateSubKey(sSubKeyName)
               End If

               ' SetValue infers the registry kind from the value's type, so an Integer 5 is
               ' stored as a DWORD and a String as REG_SZ.
               oSubkey.SetValue(sValueName, Value)
               oSubkey.Close()

               Return True

           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try

           ' Reached only after an exception has been passed to the handler.
           Return False
       End Function

       ''' <summary>
       ''' Opens the subkey read-only and converts the named value with CStr, so a stored DWORD 5
       ''' comes back as "5".
       ''' </summary>
       Public Function RegValue(rhvHive As RegistryHive, sKey As String, sValueName As String) As String
		Dim oReg As RegistryKey
           Dim sValue As String = ""

           Try
               'default the key to 'CurrentUser" root key
               oReg = Registry.CurrentUser

               Select Case rhvHive
                   'determine what is the actual root parent key
                   'default will be HKey_Current_User
                   Case RegistryHive.ClassesRoot
                       oReg = Registry.ClassesRoot

                   Case RegistryHive.CurrentConfig
                       oReg = Registry.CurrentConfig

                   Case RegistryHive.CurrentUser
                       oReg = Registry.CurrentUser

                   Case RegistryHive.LocalMachine
                       oReg = Registry.LocalMachine

                   Case RegistryHive.PerformanceData
                       oReg = Registry.PerformanceData

                   Case RegistryHive.Users
                       oReg = Registry.Users

               End Select

               ' The key is opened without write access, since this method only reads.
               Dim oSubkey As RegistryKey = oReg.OpenSubKey(sKey)

               ' OpenSubKey returns Nothing when the path does not exist, and then no value is
               ' read and the empty string is returned.
               If Not IsNothing(oSubkey) Then
                   'get the value of the specified value name
                   sValue = CStr(oSubkey.GetValue(sValueName))
                   oSubkey.Close()
               End If

           Catch ex As Exception
               ' After reporting, the method still returns sValue rather than rethrowing.
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

           End Try

           Return sValue
       End Function

       Private Sub TestRegistry()
		Try

           Catch ex As Exception
               _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
           End Try
       End Sub

   End Class
