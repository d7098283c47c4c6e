' Exposes a set of routines to COM clients under a fixed ProgId and fixed GUIDs. Each VB6RRF
' member passes its arguments unchanged to the RF member of the same name and returns its result,
' and the class keeps no state of its own. COM sees the dual interface IVB6RRF, because
' ClassInterfaceType.None stops an automatic class interface from being generated. A new routine
' must therefore be declared in both the interface and the class. The assembly is marked
' ComVisible(False), so only the types marked ComVisible(True) here are exported.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
'''  nachbildung funktionen welche bis .net2010 zu Ixletec.dll gehört hatten. Fürs interop ausgelagert.
''' </summary>
''' <remarks></remarks>
<ComVisible(True)>
<ProgId("IxletecIntl.VB6RRF")>
<Guid("84B490F2-61EB-4724-91CD-4229DE52482E")>
<ClassInterface(ClassInterfaceType.None)>
Public Class VB6RRF : Implements IVB6RRF

  ''' <summary>
  ''' All nine parameters are optional, with empty strings as defaults, so a COM caller may leave
  ''' any of them out. Because they are ByRef, the caller's own variables are passed on to RF by
  ''' reference.
  ''' </summary>
  Public Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "", Optional ByRef vsRecipient As String = "", Optional ByRef vsCC As String = "", Optional ByRef vsSubject As String = "", Optional ByRef vsSender As String = "", Optional ByRef vsAttachmentFile As String = "", Optional ByRef vsAttachmentString As String = "", Optional ByRef vsAttachmentFileName As String = "", Optional ByRef vsReplyTo As String = "") As Boolean Implements IVB6RRF.ID_SendMailNotification
    Return RF.ID_SendMailNotification(vsNotifyMessage, vsRecipient, vsCC, vsSubject, vsSender, vsAttachmentFile, vsAttachmentString, vsAttachmentFileName, vsReplyTo)
  End Function

  ''' <summary>
  ''' ID_EncodeString has the same default key, so calls that leave out vlKey on both sides pass RF
  ''' the same value.
  ''' </summary>
  Public Function ID_DecodeString(vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String Implements IVB6RRF.ID_DecodeString
    Return RF.ID_DecodeString(vsString, vlKey)
  End Function

  Public Function ID_EncodeString(vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String Implements IVB6RRF.ID_EncodeString
    Return RF.ID_EncodeString(vsString, vlKey)
  End Function

  Public Function ID_IsDST() As Boolean Implements IVB6RRF.ID_IsDST
    Return RF.ID_IsDST()
  End Function

  ''' <summary>
  ''' If viKeyLength is left out, RF receives 256.
  ''' </summary>
  Public Function ID_PrivateProfileGetString(vsSection As String, vsSetting As String, vsFileName As String, Optional ByRef viKeyLength As Short = 256) As String Implements IVB6RRF.ID_PrivateProfileGetString
    Return RF.ID_PrivateProfileGetString(vsSection, vsSetting, vsFileName, viKeyLength)
  End Function

  ''' <summary>
  ''' vvWaitTime is typed Object so that a COM caller can pass any variant. If it is omitted, RF
  ''' receives Nothing.
  ''' </summary>
  Public Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean Implements IVB6RRF.ID_TerminateApp
    Return RF.ID_TerminateApp(vvWaitTime)
  End Function

  Public Function ID_WriteLogEntry(vsMessage1 As String, vsMessage2 As String, vsSection As String) As Boolean Implements IVB6RRF.ID_WriteLogEntry
    Return RF.ID_WriteLogEntry(vsMessage1, vsMessage2, vsSection)
  End Function

  ''' <summary>
  ''' Returns nothing to the caller, so a COM client cannot tell from this call whether loading
  ''' worked.
  ''' </summary>
  Public Sub ID_LoadApplicationSettings() Implements IVB6RRF.ID_LoadApplicationSettings
    RF.ID_LoadApplicationSettings()
  End Sub

  Public Function ID_LoadAppSettings(vsApplication As String, Optional ByRef vsIdentifier As String = "", Optional ByRef vsAppLoginUserID As String = "", Optional ByRef vsAppLoginPassword As String = "") As Boolean Implements IVB6RRF.ID_LoadAppSettings
    Return RF.ID_LoadAppSettings(vsApplication, vsIdentifier, vsAppLoginUserID, vsAppLoginPassword)
  End Function

  Public Sub ID_LoadIxletecINISettings() Implements IVB6RRF.ID_LoadIxletecINISettings
    RF.ID_LoadIxletecINISettings()
  End Sub

  ''' <summary>
  ''' Each read goes to RF again, because no value is cached here.
  ''' </summary>
  Public ReadOnly Property IxletecActiveToDate() As Date Implements IVB6RRF.IxletecActiveToDate
    Get
      Return RF.IxletecActiveToDate
    End Get
  End Property

End Class
''' <summary>
''' interface für nachbildung funktionen welche bis .net 2010 zu Ixletec.dll gehört hatte.
''' </summary>
''' <remarks></remarks>
<ComVisible(True)>
<InterfaceType(ComInterfaceType.InterfaceIsDual)>
<Guid("96B67E13-93D4-4d37-852B-ABD9E397E0BA")>
Public Interface IVB6RRF

  ''' <summary>
  ''' The order and signatures here set the dual interface layout that compiled COM clients bind to.
  ''' Reordering or changing members breaks those clients, and every member must stay matched to an
  ''' Implements clause in VB6RRF.
  ''' </summary>
  Function ID_SendMailNotification(Optional ByRef vsNotifyMessage As String = "", Optional ByRef vsRecipient As String = "", Optional ByRef vsCC As String = "", Optional ByRef vsSubject As String = "", Optional ByRef vsSender As String = "", Optional ByRef vsAttachmentFile As String = "", Optional ByRef vsAttachmentString As String = "", Optional ByRef vsAttachmentFileName As String = "", Optional ByRef vsReplyTo As String = "") As Boolean
  Function ID_DecodeString(vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
  Function ID_EncodeString(vsString As String, Optional ByRef vlKey As Integer = 1234567890) As String
  Function ID_IsDST() As Boolean
  Sub ID_LoadApplicationSettings()
  Function ID_LoadAppSettings(vsApplication As String, Optional ByRef vsIdentifier As String = "", Optional ByRef vsAppLoginUserID As String = "", Optional ByRef vsAppLoginPassword As String = "") As Boolean
  Sub ID_LoadIxletecINISettings()
  Function ID_PrivateProfileGetString(vsSection As String, vsSetting As String, vsFileName As String, Optional ByRef viKeyLength As Short = 256) As String
  Function ID_TerminateApp(Optional ByRef vvWaitTime As Object = Nothing) As Boolean
  Function ID_WriteLogEntry(vsMessage1 As String, vsMessage2 As String, vsSection As String) As Boolean
  ReadOnly Property IxletecActiveToDate() As Date
End Interface
