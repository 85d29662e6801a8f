' Holds one language setting set: a numeric current and default language ID, a right-to-left flag,
' a current and a previous CultureInfo, and a table of format strings looked up by type name. The
' object only stores and returns these values and does no conversion or formatting itself. The
' format table is supplied whole through Formats and then read or changed per key through the
' keyed Formats property.
Imports System.Globalization

''' <summary>
'''   Class clsLanguage
''' </summary>
Public Class clsLanguage
  Implements ILanguage

  Private _iCurrentLanguageID As Integer
  Private _iDefaultLanguageID As Integer
  Private _bRTL As Boolean = False
  ''' <summary>
  ''' Takes the culture of the thread that constructs the instance; later changes to the thread
  ''' culture are not tracked here.
  ''' </summary>
  Private _cltCurrentCulture As CultureInfo = CultureInfo.CurrentCulture
  Private _cltPreviousCulture As CultureInfo
  ''' <summary>
  ''' Not created by this class, so a table must be assigned through Formats before the keyed
  ''' Formats property is used.
  ''' </summary>
  Private _hstFormats As Hashtable

#Region "Public Properties"

  Public Property CurrentLanguageID() As Integer Implements ILanguage.CurrentLanguageID
    Get
      Return _iCurrentLanguageID
    End Get
    Set(ByVal value As Integer)
      _iCurrentLanguageID = value
    End Set
  End Property

  Public Property RTL() As Boolean Implements ILanguage.RTL 'Right-To-Left Reading
    Get
      Return _bRTL
    End Get
    Set(ByVal value As Boolean)
      _bRTL = value
    End Set
  End Property

  Public Property DefaultLanguageID() As Integer Implements ILanguage.DefaultLanguageID
    Get
      Return _iDefaultLanguageID
    End Get
    Set(ByVal value As Integer)
      _iDefaultLanguageID = value
    End Set
  End Property

  Public Property PreviousCulture() As CultureInfo Implements ILanguage.PreviousCulture
    Get
      Return _cltPreviousCulture
    End Get
    Set(ByVal value As CultureInfo)
      _cltPreviousCulture = value
    End Set
  End Property

  Public Property CurrentCulture() As CultureInfo Implements ILanguage.CurrentCulture
    Get
      Return _cltCurrentCulture
    End Get
    Set(ByVal value As CultureInfo)
      _cltCurrentCulture = value
    End Set
  End Property

  Public Property Formats() As Hashtable
    Get
      Return _hstFormats
    End Get
    Set(ByVal value As Hashtable)
      _hstFormats = value
    End Set
  End Property

  ''' <summary>
  ''' Keys are uppercased on both read and write, so "date" and "DATE" share one entry; a missing
  ''' key reads back as Nothing.
  ''' </summary>
  Public Property Formats(ByVal sFormatType As String) As String
    Get
      Return _hstFormats.Item(sFormatType.ToUpper)
    End Get
    Set(ByVal value As String)
      _hstFormats.Item(sFormatType.ToUpper) = value
    End Set
  End Property

#End Region

End Class
