' Stand-in for the commercial Persits.PDF component, written from the project's callers
' (004 OnboardingFunctions.vb) with only the members they use. The PDF work is handed on to
' iTextSharp.LGPLv2.Core (iTextSharp 4.1.6 port): PdfReader, PdfStamper and AcroFields.
Imports System.Collections.Generic
Imports System.IO
Imports it = iTextSharp.text.pdf

Public Class PdfManager
    Public Function OpenDocument(data As Byte()) As PdfDocument
        Return New PdfDocument(data)
    End Function

    Public Function CreateParam() As PdfParam
        Return New PdfParam()
    End Function
End Class

''' <summary>Named numbers for drawing calls: "x", "y", "color" (&amp;HRRGGBB, alpha ignored), "size".</summary>
Public Class PdfParam
    Private ReadOnly _values As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

    Public Property Item(name As String) As Double
        Get
            Return Value(name, 0)
        End Get
        Set(v As Double)
            _values(name) = v
        End Set
    End Property

    Friend Function Value(name As String, fallback As Double) As Double
        Dim v As Double
        Return If(_values.TryGetValue(name, v), v, fallback)
    End Function
End Class

''' <summary>An open PDF. Changes are made through a PdfStamper and written by SaveToMemory or Save;
''' after saving, the document is opened again from the saved bytes so it stays usable.</summary>
Public Class PdfDocument
    Private _out As MemoryStream
    Friend Stamper As it.PdfStamper

    Friend Sub New(data As Byte())
        Open(data)
    End Sub

    Private Sub Open(data As Byte())
        _out = New MemoryStream()
        Stamper = New it.PdfStamper(New it.PdfReader(data), _out)
    End Sub

    Public ReadOnly Property Fonts As New PdfFonts()

    Public ReadOnly Property Form As PdfForm
        Get
            Return New PdfForm(Me)
        End Get
    End Property

    Public ReadOnly Property Pages As PdfPages
        Get
            Return New PdfPages(Me)
        End Get
    End Property

    Public Function SaveToMemory() As Byte()
        Stamper.Close()
        Dim bytes As Byte() = _out.ToArray()
        Open(bytes)
        Return bytes
    End Function

    ''' <summary>Writes the PDF to path and returns the file name written.</summary>
    Public Function Save(path As String, overwrite As Boolean) As String
        If Not overwrite AndAlso File.Exists(path) Then Throw New IOException("File already exists: " & path)
        File.WriteAllBytes(path, SaveToMemory())
        Return IO.Path.GetFileName(path)
    End Function
End Class

Public Class PdfForm
    Private ReadOnly _doc As PdfDocument

    Friend Sub New(doc As PdfDocument)
        _doc = doc
    End Sub

    Private ReadOnly Property Acro As it.AcroFields
        Get
            Return _doc.Stamper.AcroFields
        End Get
    End Property

    ''' <summary>Drops the XFA form so the AcroForm fields are the ones viewers show and fill.</summary>
    Public Sub RemoveXFA()
        Dim acroForm As it.PdfDictionary = _doc.Stamper.Reader.Catalog.GetAsDict(it.PdfName.Acroform)
        If acroForm IsNot Nothing Then acroForm.Remove(it.PdfName.Xfa)
        Acro.Xfa.XfaPresent = False
    End Sub

    ''' <summary>Every terminal field, by its full name, in the order the file lists them.</summary>
    Public ReadOnly Property Fields As PdfAnnots
        Get
            Dim list As New List(Of PdfAnnot)
            For Each name As String In Acro.Fields.Keys
                list.Add(New PdfAnnot(Acro, name, -1))
            Next
            Return New PdfAnnots(list)
        End Get
    End Property

    ''' <summary>The field of that full name, or Nothing.</summary>
    Public Function FindField(name As String) As PdfAnnot
        If Acro.GetFieldItem(name) Is Nothing Then Return Nothing
        Return New PdfAnnot(Acro, name, -1)
    End Function

    ''' <summary>Field appearances become page content and the form is removed when the document is saved.</summary>
    Public Sub Flatten()
        _doc.Stamper.FormFlattening = True
    End Sub
End Class

''' <summary>A 1-based list of fields or of a field's widgets.</summary>
Public Class PdfAnnots
    Private ReadOnly _items As List(Of PdfAnnot)

    Friend Sub New(items As List(Of PdfAnnot))
        _items = items
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As PdfAnnot
        Get
            Return _items(index - 1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property
End Class

''' <summary>A form field (widget -1) or one of its widget kids, e.g. a radio button or a checkbox of a group.</summary>
Public Class PdfAnnot
    Private ReadOnly _acro As it.AcroFields
    Private ReadOnly _name As String
    Private ReadOnly _widget As Integer
    Private Shared ReadOnly OffState As New it.PdfName("Off") ' PdfName.Off is ambiguous in VB (OFF too)

    Friend Sub New(acro As it.AcroFields, name As String, widget As Integer)
        _acro = acro
        _name = name
        _widget = widget
    End Sub

    Private ReadOnly Property Field As it.AcroFields.Item
        Get
            Return _acro.GetFieldItem(_name)
        End Get
    End Property

    Public ReadOnly Property FieldName As String
        Get
            Return _name
        End Get
    End Property

    ''' <summary>The field's /Ff flags; bit 1 is read-only.</summary>
    Public Property FieldFlags As Integer
        Get
            Dim n As it.PdfNumber = Field.GetMerged(0).GetAsNumber(it.PdfName.Ff)
            Return If(n Is Nothing, 0, n.IntValue)
        End Get
        Set(value As Integer)
            Dim f As it.AcroFields.Item = Field
            For k As Integer = 0 To f.Size - 1
                f.GetValue(k).Put(it.PdfName.Ff, New it.PdfNumber(value))
                f.GetMerged(k).Put(it.PdfName.Ff, New it.PdfNumber(value))
            Next
            f.MarkUsed(_acro, it.AcroFields.Item.WRITE_VALUE Or it.AcroFields.Item.WRITE_MERGED)
        End Set
    End Property

    ''' <summary>Widget kids of a field whose widgets are separate from the field dictionary.</summary>
    Public ReadOnly Property Children As PdfAnnots
        Get
            Dim list As New List(Of PdfAnnot)
            Dim f As it.AcroFields.Item = Field
            If _widget < 0 Then
                For k As Integer = 0 To f.Size - 1
                    If f.GetWidget(k) IsNot f.GetValue(k) Then list.Add(New PdfAnnot(_acro, _name, k))
                Next
            End If
            Return New PdfAnnots(list)
        End Get
    End Property

    ''' <summary>The export value that switches this checkbox or radio widget on ("" for other fields).</summary>
    Public ReadOnly Property FieldOnValue As String
        Get
            Dim ap As it.PdfDictionary = Field.GetWidget(Math.Max(_widget, 0)).GetAsDict(it.PdfName.Ap)
            Dim n As it.PdfObject = If(ap Is Nothing, Nothing, ap.GetDirectObject(it.PdfName.N))
            If n Is Nothing OrElse Not n.IsDictionary() Then Return ""
            For Each state As it.PdfName In CType(n, it.PdfDictionary).Keys
                If Not state.Equals(OffState) Then Return it.PdfName.DecodeName(state.ToString())
            Next
            Return ""
        End Get
    End Property

    ''' <summary>Sets the value and builds its appearance, in font where given (text and choice fields).
    ''' A checkbox or radio value switches on the widgets whose on-value it is; "Off" on a widget
    ''' kid switches that widget off.</summary>
    Public Sub SetFieldValue(value As String, font As PdfFont)
        If _widget >= 0 AndAlso value = "Off" Then
            Dim f As it.AcroFields.Item = Field
            If _acro.GetField(_name) = FieldOnValue Then _acro.SetField(_name, "Off")
            f.GetWidget(_widget).Put(it.PdfName.[As], OffState)
            f.GetMerged(_widget).Put(it.PdfName.[As], OffState)
            f.MarkUsed(_acro, it.AcroFields.Item.WRITE_WIDGET Or it.AcroFields.Item.WRITE_MERGED)
            Return
        End If
        Dim type As Integer = _acro.GetFieldType(_name)
        If font IsNot Nothing AndAlso (type = it.AcroFields.FIELD_TYPE_TEXT OrElse type = it.AcroFields.FIELD_TYPE_COMBO OrElse type = it.AcroFields.FIELD_TYPE_LIST) Then
            _acro.SetFieldProperty(_name, "textfont", font.BaseFont, Nothing)
        End If
        _acro.SetField(_name, If(value, ""))
    End Sub
End Class

Public Class PdfFonts
    ''' <summary>One of the 14 standard PDF fonts, e.g. "Helvetica-Bold".</summary>
    Default Public ReadOnly Property Item(name As String) As PdfFont
        Get
            Return New PdfFont(it.BaseFont.CreateFont(name, it.BaseFont.WINANSI, it.BaseFont.NOT_EMBEDDED), 0)
        End Get
    End Property

    ''' <summary>A TrueType/OpenType font file, embedded; when its licence forbids embedding it is
    ''' loaded unembedded and Embedding is 2.</summary>
    Public Function LoadFromFile(path As String) As PdfFont
        Try
            Return New PdfFont(it.BaseFont.CreateFont(path, it.BaseFont.IDENTITY_H, it.BaseFont.EMBEDDED), 0)
        Catch ex As iTextSharp.text.DocumentException
            Return New PdfFont(it.BaseFont.CreateFont(path, it.BaseFont.IDENTITY_H, it.BaseFont.NOT_EMBEDDED), 2)
        End Try
    End Function
End Class

Public Class PdfFont
    Friend ReadOnly BaseFont As it.BaseFont

    Friend Sub New(font As it.BaseFont, embedding As Integer)
        BaseFont = font
        Me.Embedding = embedding
    End Sub

    ''' <summary>2 when the font's licence prohibits embedding, else 0.</summary>
    Public ReadOnly Property Embedding As Integer
End Class

Public Class PdfPages
    Private ReadOnly _doc As PdfDocument

    Friend Sub New(doc As PdfDocument)
        _doc = doc
    End Sub

    ''' <summary>Page by 1-based number.</summary>
    Default Public ReadOnly Property Item(index As Integer) As PdfPage
        Get
            Return New PdfPage(_doc, index)
        End Get
    End Property
End Class

Public Class PdfPage
    Private ReadOnly _doc As PdfDocument
    Private ReadOnly _number As Integer

    Friend Sub New(doc As PdfDocument, number As Integer)
        _doc = doc
        _number = number
    End Sub

    Public ReadOnly Property Canvas As PdfCanvas
        Get
            Return New PdfCanvas(_doc, _number)
        End Get
    End Property
End Class

Public Class PdfCanvas
    Private ReadOnly _doc As PdfDocument
    Private ReadOnly _number As Integer

    Friend Sub New(doc As PdfDocument, number As Integer)
        _doc = doc
        _number = number
    End Sub

    ''' <summary>Draws one line of text over the page, starting at param x and with its baseline at
    ''' param y (points from the lower-left corner), in param color (default black) and size (default 10).</summary>
    Public Sub DrawText(text As String, param As PdfParam, font As PdfFont)
        Dim rgb As Integer = CInt(param.Value("color", 0)) And &HFFFFFF
        Dim cb As it.PdfContentByte = _doc.Stamper.GetOverContent(_number)
        cb.BeginText()
        cb.SetFontAndSize(font.BaseFont, CSng(param.Value("size", 10)))
        cb.SetRgbColorFill(rgb >> 16, (rgb >> 8) And &HFF, rgb And &HFF)
        cb.SetTextMatrix(CSng(param.Value("x", 0)), CSng(param.Value("y", 0)))
        cb.ShowText(text)
        cb.EndText()
    End Sub
End Class
