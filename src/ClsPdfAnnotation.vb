Option Explicit On

''' <summary>
''' A PDF annotation kept as a dictionary: the subtype, text, flags and rectangle are each stored as
''' an entry under a key from def.
''' </summary>
Public Class ClsPdfAnnotation

    Inherits clsPdfDictionnary

    Public Sub New(ByVal type As AnnotationTypes)

        'on fixe le type
        Me.SubType = type

        'on place par defaut l'annotation en (300,300)
        Me.Location(300, 300, 300, 300)
        MyBase.Modified()
    End Sub

    Public WriteOnly Property SetCharacteristic() As AnnotationFlags
        Set(ByVal value As AnnotationFlags)
            ' This replaces the whole flags entry with value. Earlier flags are not merged in, so
            ' combine them with Or before assigning.
            Me.Add(def.PDF_F, CreateNumericObject(value))
        End Set
    End Property

    ''' <summary>
    ''' Le type de l'annotation (text,...)
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SubType() As AnnotationTypes
        Get
            ' Any stored string maps back to Text, so this getter always returns Text.
            Return StringToAnnotationType(MyBase.GetDate(def.PDF_SUBTYPE))
        End Get

        Set(ByVal value As AnnotationTypes)
            ' Types other than Text are written with an empty name string.
            MyBase.Add(def.PDF_SUBTYPE, CreateNameObject(Me.AnnotationTypeToString(value)), True)
        End Set
    End Property

    ''' <summary>
    ''' Le text de l'annotation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Contents() As String
        Get
            Return MyBase.GetString(def.PDF_CONTENTS)
        End Get

        Set(ByVal value As String)
            MyBase.Add(def.PDF_CONTENTS, CreateLiteralStringObject(value), True)
        End Set
    End Property

    Public Sub Location(ByVal llx As Double, ByVal lly As Double, ByVal urx As Double, ByVal ury As Double)
        ' The arguments are the lower-left corner (llx, lly) followed by the upper-right corner
        ' (urx, ury).
        Me.Rectangle = util.CreateRectangle(llx, lly, urx, ury)
    End Sub

    ''' <summary>
    ''' Renvoie vrai si un indicateur core des flags du champ Differents flags
    ''' </summary>
    ''' <param name="flag"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HasCharacteristic(ByVal flag As AnnotationFlags) As Boolean

        Dim flagObj As clsPdfBaseObject
        flagObj = MyBase.Item(def.PDF_F)
        Dim flagValue As Long
        ' A missing flags entry counts as 0, so any nonzero flag then returns False.
        If Not flagObj Is Nothing Then
            flagValue = flagObj.GetLong
        Else
            flagValue = 0
        End If

        ' Every bit of flag must be set. For example, flagValue 4 with flag 6 gives 4 And 6 = 4,
        ' which is not 6, so the result is False. A flag of 0 always returns True.
        Return (flagValue And flag) = flag
    End Function

    ''' <summary>
    ''' Le rectangle de l'annotation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Property Rectangle() As PdfRectangle
        Get
            Return MyBase.GetRectangle(def.PDF_RECT)
        End Get

        Set(ByVal value As PdfRectangle)
            MyBase.Add(def.PDF_RECT, CreateRectangleObject(value), True)
        End Set
    End Property

    Private Function AnnotationTypeToString(ByVal type As AnnotationTypes) As String
        Select Case type
            Case AnnotationTypes.Text
                Return def.PDF_TEXT
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' The Case Else branch makes unknown strings default to Text instead of failing.
    ''' </summary>
    Private Function StringToAnnotationType(ByVal type As String) As AnnotationTypes
        Select Case type
            Case def.PDF_TEXT
                Return AnnotationTypes.Text
            Case Else
                Return AnnotationTypes.Text
        End Select
    End Function
End Class
