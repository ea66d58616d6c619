' Stand-in for the Visual Basic 6 compatibility library (Microsoft.VisualBasic.Compatibility.dll),
' which Mono does not ship: only the members that Prisalia calls, doing their real work.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows.Forms

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support
        ' Twips are 1/1440 inch; the screen resolution gives how many make a pixel.
        Private ReadOnly Property DpiX As Single
            Get
                Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                    Return g.DpiX
                End Using
            End Get
        End Property

        Private ReadOnly Property DpiY As Single
            Get
                Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                    Return g.DpiY
                End Using
            End Get
        End Property

        Public Function TwipsPerPixelX() As Single
            Return 1440.0F / DpiX
        End Function

        Public Function TwipsPerPixelY() As Single
            Return 1440.0F / DpiY
        End Function

        Public Function PixelsToTwipsX(ByVal x As Double) As Double
            Return x * TwipsPerPixelX()
        End Function

        Public Function PixelsToTwipsY(ByVal y As Double) As Double
            Return y * TwipsPerPixelY()
        End Function

        Public Function TwipsToPixelsX(ByVal x As Double) As Double
            Return x / TwipsPerPixelX()
        End Function

        Public Function TwipsToPixelsY(ByVal y As Double) As Double
            Return y / TwipsPerPixelY()
        End Function

        ' A shallow copy of an array (Nothing stays Nothing), as VB6 assigned arrays by value.
        Public Function CopyArray(ByVal source As Array) As Array
            If source Is Nothing Then Return Nothing
            Return CType(source.Clone(), Array)
        End Function

        ' As VB6's Format, a string that holds a number is formatted as that number.
        Public Function Format(ByVal expression As Object, Optional ByVal style As String = "") As String
            If TypeOf expression Is String AndAlso IsNumeric(expression) Then expression = CDbl(expression)
            Return Strings.Format(expression, style)
        End Function
    End Module

    ' A string of a fixed length, padded with spaces, as VB6's String * n.
    Public Class FixedLengthString
        Private ReadOnly length As Integer
        Private text As String

        Public Sub New(ByVal maxChars As Integer)
            length = maxChars
            Value = Nothing
        End Sub

        Public Property Value As String
            Get
                Return text
            End Get
            Set(ByVal v As String)
                If v Is Nothing Then v = ""
                text = If(v.Length >= length, v.Substring(0, length), v.PadRight(length))
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return text
        End Function
    End Class

    ' A VB6 control array of text boxes: the boxes are reached by their index.
    Public Class TextBoxArray
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly boxes As New Collections.Generic.SortedDictionary(Of Short, TextBox)

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            If container IsNot Nothing Then container.Add(Me)
        End Sub

        Public Sub SetIndex(ByVal box As TextBox, ByVal index As Short)
            boxes(index) = box
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Short) As TextBox
            Get
                Return boxes(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return boxes.Count
            End Get
        End Property

        ' Loads a new box at that index, on the form of the first one, as VB6's Load statement did.
        Public Sub Load(ByVal index As Short)
            Dim box As New TextBox()
            If boxes.Count > 0 Then
                Dim first As TextBox = boxes.Values.First()
                box.Visible = False
                If first.Parent IsNot Nothing Then first.Parent.Controls.Add(box)
            End If
            boxes(index) = box
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
