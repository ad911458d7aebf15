' Wraps a Hashtable that maps PDF name keys to clsPdfBaseObject values, along with an object
' number, a generation number and a dirty flag. Add keeps the first value for a key unless
' overwrite is passed. The typed getters look a key up and fall back to an empty string or a new
' rectangle when it is missing.
Imports System.Collections

Public Class clsPdfDictionnary
  Private _dictionnary As Hashtable = New Hashtable
  Private _dirty As Boolean
  Private _objectNumber As Long
  Private _generationNumber As Long

  Friend Sub New()
    init()
  End Sub

  ''' <summary>
  ''' The given Hashtable becomes the store itself, so changes made through either reference are
  ''' seen by both.
  ''' </summary>
  Friend Sub New(ByVal dict As Hashtable)
    _dictionnary = dict
    init()
  End Sub

#Region "properties"

  Friend Property Dirty() As Boolean
    Get
      Return _dirty
    End Get
    Set(ByVal Value As Boolean)
      _dirty = Value
    End Set
  End Property

  Friend Property GenerationNumber() As Long
    Get
      Return _generationNumber
    End Get
    Set(ByVal Value As Long)
      _generationNumber = Value
    End Set
  End Property

  Friend Property ObjectNumber() As Long
    Get
      Return _objectNumber
    End Get
    Set(ByVal Value As Long)
      _objectNumber = Value
    End Set
  End Property

  Protected Friend Property HashTable() As Hashtable
    Get
      Return _dictionnary
    End Get
    Set(ByVal Value As Hashtable)
      _dictionnary = Value
    End Set
  End Property

#End Region

  Friend Sub Modified()
    _dirty = True
  End Sub

  Friend Sub Add(ByVal key As String, ByVal obj As clsPdfBaseObject)
    If Not _dictionnary.ContainsKey(key) Then
      _dictionnary.Add(key, obj)
    End If
  End Sub

  ''' <summary>
  ''' With overwrite, the old entry is removed first, so the two-argument Add, which ignores
  ''' existing keys, can insert the new one.
  ''' </summary>
  Friend Sub Add(ByVal key As String, ByVal obj As clsPdfBaseObject, ByVal overwrite As Boolean)
    If overwrite AndAlso _dictionnary.ContainsKey(key) Then
      _dictionnary.Remove(key)
    End If
    If Not _dictionnary.ContainsKey(key) Then
      Add(key, obj)
    End If
  End Sub

  Friend Sub Remove(ByVal key As String)
    If _dictionnary.ContainsKey(key) Then
      _dictionnary.Remove(key)
    End If
  End Sub

  ''' <summary>
  ''' Returns Nothing for a missing key, and also for a stored value that is not a clsPdfBaseObject,
  ''' because TryCast gives Nothing.
  ''' </summary>
  Friend Function Item(ByVal key As String) As clsPdfBaseObject
    Item = Nothing
    If _dictionnary.ContainsKey(key) Then
      Item = TryCast(_dictionnary(key), clsPdfBaseObject)
    End If
    Return Item
  End Function

  Friend Function ContainsKey(ByVal key As String) As Boolean
    Return _dictionnary.ContainsKey(key)
  End Function

#Region "get properties"

  Friend Function GetDate(ByVal token As String) As String
    GetDate = ""
    Dim obj As clsPdfBaseObject = Item(token)
    If Not IsNothing(obj) Then
      GetDate = obj.GetDate
    End If
  End Function

  Friend Function GetString(ByVal token As String) As String
    GetString = ""
    Dim obj As clsPdfBaseObject = Item(token)
    If Not IsNothing(obj) Then
      GetString = obj.GetString
    End If
  End Function

  Friend Function GetRectangle(ByVal token As String) As def.PdfRectangle
    GetRectangle = New def.PdfRectangle
    Dim obj As clsPdfBaseObject = Item(token)
    If Not IsNothing(obj) Then
      GetRectangle = obj.GetRectangle
    End If
  End Function

#End Region

  ''' <summary>
  ''' Both constructors start with object and generation numbers of -1 and the dirty flag cleared.
  ''' </summary>
  Private Sub init()
    _objectNumber = -1
    _generationNumber = -1
    _dirty = False
  End Sub

End Class
