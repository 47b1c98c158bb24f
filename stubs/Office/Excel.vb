' A stand-in for Excel's object model: the members that the project calls. Cells keep the values
' and font colours written to them; shapes are recorded with all that was set on them.

Namespace Microsoft.Office.Core

    Public Enum RibbonControlSize
        RibbonControlSizeLarge
    End Enum

    ''' <summary>
    ''' msoTrue is 1 in this stub, while Office defines msoTrue as -1.
    ''' </summary>
    Public Enum MsoTriState
        msoFalse
        msoTrue
    End Enum

    Public Enum MsoShapeType
        msoAutoShape
        msoLine
        msoTextBox
    End Enum

    Public Enum MsoAutoShapeType
        msoShapeRectangle
        msoShapeOval
    End Enum

    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal
        msoTextOrientationUpward
    End Enum

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public Property ActiveSheet As Object
    End Class

    Public Class Worksheet
        Private ReadOnly application As Application
        Private ReadOnly cellsByAddress As New Dictionary(Of String, Range)

        Public ReadOnly Property Shapes As New Shapes

        Public Sub New(ByVal application As Application)
            Me.application = application
        End Sub

        Public Sub [Select]()
            application.ActiveSheet = Me
        End Sub

        ''' <summary>
        ''' Any row and column are accepted, and each address gets a Range on first use; Excel
        ''' raises an error for a row or column of 0 or beyond the sheet.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As Range
            Get
                Dim key As String = row & "," & column
                If Not cellsByAddress.ContainsKey(key) Then
                    cellsByAddress(key) = New Range(row)
                End If
                Return cellsByAddress(key)
            End Get
        End Property
    End Class

    Public Class Range
        ''' <summary>Every row has the standard height of 15 points.</summary>
        Private Const RowHeight As Double = 15

        Public Property Value As Object
        Public ReadOnly Property Font As New Font
        Public ReadOnly Property Top As Double

        ''' <summary>
        ''' Top here treats every row as 15 points high, while Excel adds up the actual heights of
        ''' the rows above.
        ''' </summary>
        Public Sub New(ByVal row As Integer)
            Top = (row - 1) * RowHeight
        End Sub
    End Class

    Public Class Font
        Public Property Color As Integer
    End Class

    Public Class Shapes
        Private ReadOnly list As New List(Of Shape)

        Public ReadOnly Property Count As Integer
            Get
                Return list.Count
            End Get
        End Property

        ''' <summary>The shape at index 1 to Count, in the order they were added.</summary>
        Public Function Item(ByVal index As Integer) As Shape
            Return list(index - 1)
        End Function

        Public Function AddShape(ByVal type As Microsoft.Office.Core.MsoAutoShapeType, ByVal left As Single, ByVal top As Single,
                                 ByVal width As Single, ByVal height As Single) As Shape
            Return Add(New Shape(Me, Microsoft.Office.Core.MsoShapeType.msoAutoShape, left, top, width, height) With {.AutoShapeType = type})
        End Function

        ''' <summary>A line keeps its begin point as Left and Top, and its end less its begin as Width and Height.</summary>
        Public Function AddLine(ByVal beginX As Single, ByVal beginY As Single, ByVal endX As Single, ByVal endY As Single) As Shape
            ' Excel reports a line's Left, Top, Width and Height as its bounding box, never a
            ' negative size; here Width or Height is negative when the end lies left of or above
            ' the begin.
            Return Add(New Shape(Me, Microsoft.Office.Core.MsoShapeType.msoLine, beginX, beginY, endX - beginX, endY - beginY))
        End Function

        Public Function AddTextbox(ByVal orientation As Microsoft.Office.Core.MsoTextOrientation, ByVal left As Single, ByVal top As Single,
                                   ByVal width As Single, ByVal height As Single) As Shape
            Dim shape As New Shape(Me, Microsoft.Office.Core.MsoShapeType.msoTextBox, left, top, width, height)
            shape.TextFrame.Orientation = orientation
            Return Add(shape)
        End Function

        Private Function Add(ByVal shape As Shape) As Shape
            list.Add(shape)
            Return shape
        End Function

        Friend Sub Remove(ByVal shape As Shape)
            list.Remove(shape)
        End Sub
    End Class

    Public Class Shape
        Private ReadOnly parent As Shapes

        Public ReadOnly Property Type As Microsoft.Office.Core.MsoShapeType
        Public Property AutoShapeType As Microsoft.Office.Core.MsoAutoShapeType
        Public ReadOnly Property Left As Single
        Public ReadOnly Property Top As Single
        Public ReadOnly Property Width As Single
        Public ReadOnly Property Height As Single
        Public ReadOnly Property Line As New LineFormat
        Public ReadOnly Property Fill As New FillFormat
        Public ReadOnly Property TextFrame As New TextFrame
        Public ReadOnly Property TextEffect As New TextEffectFormat

        Friend Sub New(ByVal parent As Shapes, ByVal type As Microsoft.Office.Core.MsoShapeType,
                       ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single)
            Me.parent = parent
            Me.Type = type
            Me.Left = left : Me.Top = top : Me.Width = width : Me.Height = height
        End Sub

        Public Sub Delete()
            parent.Remove(Me)
        End Sub
    End Class

    Public Class ColorFormat
        Public Property RGB As Integer
    End Class

    Public Class LineFormat
        Public Property Weight As Single
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public ReadOnly Property ForeColor As New ColorFormat
    End Class

    Public Class FillFormat
        Public Property Visible As Microsoft.Office.Core.MsoTriState = Microsoft.Office.Core.MsoTriState.msoTrue
        Public ReadOnly Property ForeColor As New ColorFormat
    End Class

    Public Class TextFrame
        Private ReadOnly text As New Characters

        Public Property Orientation As Microsoft.Office.Core.MsoTextOrientation

        Public Function Characters() As Characters
            Return text
        End Function
    End Class

    Public Class Characters
        Public Property Text As String
    End Class

    Public Class TextEffectFormat
        Public Property FontSize As Single
    End Class

End Namespace
