''' <summary>
''' Exposes an encryption dictionary's filter name and permission bits. P is read once at
''' construction; without it, UserRight grants every flag.
''' </summary>
Public Class clsPdfEncryption

    Inherits clsPdfDictionnary

    Private _hasUserRight As Boolean = False
    Private _userRights As Long

    Friend Sub New(ByVal dict As Hashtable)
        MyBase.New(dict)
        Dim item As clsPdfBaseObject = Me.Item(def.PDF_P)
        If Not item Is Nothing Then
            _hasUserRight = True
            _userRights = item.GetLong
        End If
    End Sub


    Public ReadOnly Property HasUserRights() As Boolean
        Get
            Return _hasUserRight
        End Get
    End Property

    Public ReadOnly Property Filter() As String
        Get
            Return GetString(def.PDF_FILTER)
        End Get
    End Property

    Public Function UserRight(ByVal flag As def.UserAccess) As Boolean
        If _hasUserRight Then
            ' Every bit of flag must be set in P: with P = 12, flag 4 passes and flag 5 fails.
            Return (flag And _userRights) = flag
        Else
            Return True
        End If
    End Function
End Class
