' Stand-in for Excel's drawing layer (Microsoft.Office.Interop.Excel.Shapes and Shape). Nothing is
' drawn: each shape keeps its type, position, size, text, colours and connections as set.
Imports System.Collections.Generic
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Shapes
        Implements IEnumerable
        Private ReadOnly mSheet As Worksheet
        Friend ReadOnly List As New List(Of Shape)

        Friend Sub New(ws As Worksheet)
            mSheet = ws
        End Sub

        Private Function Add(s As Shape) As Shape
            ' A new name is the kind plus the count plus one, so after a Delete a new shape can
            ' repeat a name still on the sheet; Excel keeps counting up instead.
            s.Name = s.Kind & " " & (List.Count + 1)
            List.Add(s)
            Return s
        End Function

        Public Function AddShape(Type As MsoAutoShapeType, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            Return Add(New Shape(Me, MsoShapeType.msoAutoShape) With {.AutoShapeType = Type, .Left = Left, .Top = Top, .Width = Width, .Height = Height})
        End Function

        Public Function AddTextbox(Orientation As MsoTextOrientation, Left As Single, Top As Single, Width As Single, Height As Single) As Shape
            ' Orientation is ignored, so the text frame's Orientation stays unset, while Excel
            ' sets it from this argument.
            Return Add(New Shape(Me, MsoShapeType.msoTextBox) With {.Left = Left, .Top = Top, .Width = Width, .Height = Height})
        End Function

        Public Function AddLine(BeginX As Single, BeginY As Single, EndX As Single, EndY As Single) As Shape
            Return Add(New Shape(Me, MsoShapeType.msoLine) With {.Left = Math.Min(BeginX, EndX), .Top = Math.Min(BeginY, EndY),
                       .Width = Math.Abs(EndX - BeginX), .Height = Math.Abs(EndY - BeginY)})
        End Function

        Public Function AddConnector(Type As MsoConnectorType, BeginX As Single, BeginY As Single, EndX As Single, EndY As Single) As Shape
            ' The connector Type is ignored, so straight, elbow and curved connectors all come out
            ' alike here.
            Dim s As New Shape(Me, MsoShapeType.msoLine) With {.Connector = True, .Left = Math.Min(BeginX, EndX), .Top = Math.Min(BeginY, EndY),
                       .Width = Math.Abs(EndX - BeginX), .Height = Math.Abs(EndY - BeginY)}
            Return Add(s)
        End Function

        Public Function BuildFreeform(EditingType As MsoEditingType, X1 As Single, Y1 As Single) As FreeformBuilder
            Return New FreeformBuilder(Me, X1, Y1)
        End Function

        Friend Function AddFreeform(points As List(Of PointF)) As Shape
            Dim x0 As Single = points.Min(Function(p) p.X), y0 As Single = points.Min(Function(p) p.Y)
            Dim s As New Shape(Me, MsoShapeType.msoFreeform) With {.Left = x0, .Top = y0,
                .Width = points.Max(Function(p) p.X) - x0, .Height = points.Max(Function(p) p.Y) - y0}
            s.Nodes.AddRange(points)
            Return Add(s)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Shape
            Get
                If TypeOf Index Is String Then
                    Dim s As Shape = List.Find(Function(x) x.Name = CStr(Index))
                    If s Is Nothing Then Throw New ArgumentException("The item with the specified name wasn't found.")
                    Return s
                End If
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Friend ReadOnly Property Sheet As Worksheet
            Get
                Return mSheet
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Public Structure PointF
        Public X As Single
        Public Y As Single
    End Structure

    Partial Public Class FreeformBuilder
        Private ReadOnly mShapes As Shapes
        Private ReadOnly mPoints As New List(Of PointF)
        Friend Sub New(s As Shapes, x As Single, y As Single)
            mShapes = s
            mPoints.Add(New PointF With {.X = x, .Y = y})
        End Sub
        Public Sub AddNodes(SegmentType As MsoSegmentType, EditingType As MsoEditingType, X1 As Single, Y1 As Single,
                            Optional X2 As Object = Nothing, Optional Y2 As Object = Nothing, Optional X3 As Object = Nothing, Optional Y3 As Object = Nothing)
            ' Only the end point is kept: the segment type and the control points X2 to Y3 of a
            ' curve are dropped, so every segment becomes a straight node, unlike Excel.
            mPoints.Add(New PointF With {.X = X1, .Y = Y1})
        End Sub
        Public Function ConvertToShape() As Shape
            Return mShapes.AddFreeform(mPoints)
        End Function
    End Class

    Partial Public Class Shape
        Private ReadOnly mOwner As Shapes
        Friend Connector As Boolean

        Friend Sub New(owner As Shapes, type As MsoShapeType)
            mOwner = owner
            Me.Type = type
        End Sub

        Friend ReadOnly Property Kind As String
            Get
                Select Case Type
                    Case MsoShapeType.msoTextBox : Return "TextBox"
                    Case MsoShapeType.msoLine : Return If(Connector, "Connector", "Line")
                    Case MsoShapeType.msoFreeform : Return "Freeform"
                    Case Else : Return "AutoShape"
                End Select
            End Get
        End Property

        Public Property Name As String
        Public ReadOnly Property Type As MsoShapeType
        Public Property AutoShapeType As MsoAutoShapeType
        Public Property Left As Single
        Public Property Top As Single
        Public Property Width As Single
        Public Property Height As Single
        Public Property Rotation As Single
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public Property Placement As Object
        Public Property OnAction As String
        Public ReadOnly Property Fill As New FillFormat()
        Public ReadOnly Property Line As New LineFormat()
        Public ReadOnly Property Shadow As New ShadowFormat()
        Public ReadOnly Property TextFrame As New TextFrame()
        Public ReadOnly Property Adjustments As New Adjustments()
        Public ReadOnly Property ConnectorFormat As New ConnectorFormat()
        Public ReadOnly Property Nodes As New List(Of PointF)
        Public Property Flipped As New List(Of MsoFlipCmd)

        Public ReadOnly Property Connector_ As MsoTriState
            Get
                Return If(Connector, MsoTriState.msoTrue, MsoTriState.msoFalse)
            End Get
        End Property

        ''' <summary>
        ''' Factor always scales the current width, whatever RelativeToOriginalSize says. The Scale
        ''' argument is ignored, so the left edge always stays put, whereas Excel can keep the
        ''' middle or the right edge fixed.
        ''' </summary>
        Public Sub ScaleWidth(Factor As Single, RelativeToOriginalSize As MsoTriState, Optional Scale As Object = Nothing)
            Width *= Factor
        End Sub

        Public Sub ScaleHeight(Factor As Single, RelativeToOriginalSize As MsoTriState, Optional Scale As Object = Nothing)
            Height *= Factor
        End Sub

        Public Sub Flip(FlipCmd As MsoFlipCmd)
            Flipped.Add(FlipCmd)
        End Sub

        Public Sub IncrementLeft(Increment As Single)
            Left += Increment
        End Sub

        Public Sub IncrementTop(Increment As Single)
            Top += Increment
        End Sub

        Public Sub Delete()
            If mOwner IsNot Nothing Then mOwner.List.Remove(Me)
        End Sub

        Public Sub [Select](Optional Replace As Object = Nothing)
            If mOwner IsNot Nothing Then
                mOwner.Sheet.Activate()
                mOwner.Sheet.SelectedShape = Me
            End If
        End Sub
    End Class

    Partial Public Class Adjustments
        Private ReadOnly mItems As New Dictionary(Of Integer, Single)
        Default Public Property Item(Index As Integer) As Single
            Get
                Dim v As Single = 0
                mItems.TryGetValue(Index, v)
                Return v
            End Get
            Set(value As Single)
                mItems(Index) = value
            End Set
        End Property
    End Class

    Partial Public Class ConnectorFormat
        Public Property BeginConnectedShape As Shape
        Public Property EndConnectedShape As Shape
        Public Property BeginConnectionSite As Integer
        Public Property EndConnectionSite As Integer
        Public Sub BeginConnect(ConnectedShape As Shape, ConnectionSite As Integer)
            BeginConnectedShape = ConnectedShape
            BeginConnectionSite = ConnectionSite
        End Sub
        Public Sub EndConnect(ConnectedShape As Shape, ConnectionSite As Integer)
            EndConnectedShape = ConnectedShape
            EndConnectionSite = ConnectionSite
        End Sub
    End Class

    Partial Public Class TextFrame
        Private mText As String = ""
        Friend Property Text As String
            Get
                Return mText
            End Get
            Set(value As String)
                mText = value
            End Set
        End Property
        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            ' Start and Length are ignored, so this always covers the whole text, where Excel
            ' gives only the chosen characters.
            Return New Characters(New TextHolder(Me))
        End Function
        Public Property HorizontalAlignment As Object
        Public Property VerticalAlignment As Object
        Public Property Orientation As Object
        Public Property AutoSize As Object
        Public Property MarginLeft As Single
        Public Property MarginRight As Single
        Public Property MarginTop As Single
        Public Property MarginBottom As Single

        Partial Public Class TextHolder
            Private ReadOnly mFrame As TextFrame
            Friend Sub New(f As TextFrame)
                mFrame = f
            End Sub
            Public Property Text As String
                Get
                    Return mFrame.Text
                End Get
                Set(value As String)
                    mFrame.Text = value
                End Set
            End Property
        End Class
    End Class

End Namespace
