' Stand-in for Office's shared library (Microsoft.Office.Core): the command bars that hold the
' add-in's menu, the drawing formats that shapes and charts use, and the Mso... enumerations.
Imports System.Collections.Generic

Namespace Microsoft.Office.Core

    Partial Public Class CommandBars
        Implements IEnumerable
        Private ReadOnly mList As New List(Of CommandBar)

        ''' <summary>
        ''' Only these two bars exist in this stub, the menu bar first and the Drawing bar second,
        ''' whereas Office supplies many built-in bars.
        ''' </summary>
        Public Sub New()
            mList.Add(New CommandBar("Worksheet Menu Bar"))
            mList.Add(NewDrawingBar())
        End Sub

        ''' <summary>The Drawing bar with the built-in buttons the add-in executes: the straight,
        ''' elbow and curved connector tools (one of them on at a time) and Snap to Grid.</summary>
        Private Shared Function NewDrawingBar() As CommandBar
            Dim bar As New CommandBar("Drawing")
            Dim tools As New List(Of CommandBarButton)
            Dim captions() As String = {"Straight Connector", "Elbow Connector", "Curved Connector"}
            Dim ids() As Integer = {2640, 2642, 2644}
            For i As Integer = 0 To 2
                Dim b As CommandBarButton = CType(bar.Controls.Add(Id:=ids(i)), CommandBarButton)
                b.Caption = captions(i)
                b.ToolGroup = tools
                tools.Add(b)
            Next
            Dim snap As CommandBarButton = CType(bar.Controls.Add(Id:=549), CommandBarButton)
            snap.Caption = "Snap to Grid"
            snap.IsToggle = True
            Return bar
        End Function

        Public ReadOnly Property ActiveMenuBar As CommandBar
            Get
                Return mList(0)
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As CommandBar
            Get
                ' An unknown bar name gives Nothing in this stub, unlike Office, which raises an
                ' error.
                If TypeOf Index Is String Then Return mList.Find(Function(b) b.Name = CStr(Index))
                Return mList(CInt(Index) - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mList.Count
            End Get
        End Property

        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing,
                                    Optional Tag As Object = Nothing, Optional Visible As Object = Nothing) As CommandBarControl
            For Each b As CommandBar In mList
                Dim c As CommandBarControl = b.FindControl(Type, Id, Tag, Visible, True)
                If c IsNot Nothing Then Return c
            Next
            Return Nothing
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mList.GetEnumerator()
        End Function
    End Class

    Partial Public Class CommandBar
        Friend Sub New(name As String)
            Me.Name = name
            Controls = New CommandBarControls(Nothing)
        End Sub
        Public ReadOnly Property Name As String
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public ReadOnly Property Controls As CommandBarControls

        ''' <summary>The first control of the given type, id and tag; with Recursive, in popups too.</summary>
        Public Function FindControl(Optional Type As Object = Nothing, Optional Id As Object = Nothing,
                                    Optional Tag As Object = Nothing, Optional Visible As Object = Nothing,
                                    Optional Recursive As Object = Nothing) As CommandBarControl
            ' The Visible argument is ignored here, while Office can limit the search to visible
            ' controls only.
            Return Controls.Find(Type, Id, Tag, Recursive IsNot Nothing AndAlso CBool(Recursive))
        End Function
    End Class

    Partial Public Class CommandBarControls
        Implements IEnumerable
        Private ReadOnly mParent As CommandBarControl
        Friend ReadOnly List As New List(Of CommandBarControl)

        Friend Sub New(parent As CommandBarControl)
            mParent = parent
        End Sub

        ''' <summary>Adds a button (the default) or a popup before Before or at the end.</summary>
        Public Function Add(Optional Type As Object = Nothing, Optional Id As Object = Nothing,
                            Optional Parameter As Object = Nothing, Optional Before As Object = Nothing,
                            Optional Temporary As Object = Nothing) As CommandBarControl
            ' Parameter and Temporary are ignored in this stub, whereas Office keeps Parameter on
            ' the control and removes a temporary control when the application closes.
            Dim t As MsoControlType = If(Type Is Nothing, MsoControlType.msoControlButton, CType(CInt(Type), MsoControlType))
            Dim c As CommandBarControl
            If t = MsoControlType.msoControlPopup Then
                c = New CommandBarPopup(Me)
            Else
                c = New CommandBarButton(Me)
            End If
            c.Type = t
            If Id IsNot Nothing Then c.Id = CInt(Id)
            If Before IsNot Nothing AndAlso CInt(Before) >= 1 AndAlso CInt(Before) <= List.Count Then
                List.Insert(CInt(Before) - 1, c)
            Else
                List.Add(c)
            End If
            Return c
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As CommandBarControl
            Get
                ' A caption that matches no control gives Nothing in this stub, where Office
                ' raises an error.
                If TypeOf Index Is String Then Return List.Find(Function(c) c.Caption = CStr(Index))
                Return List(CInt(Index) - 1)
            End Get
        End Property

        Friend Function Find(Type As Object, Id As Object, Tag As Object, recursive As Boolean) As CommandBarControl
            For Each c As CommandBarControl In List
                If (Type Is Nothing OrElse CInt(Type) = c.Type) AndAlso (Id Is Nothing OrElse CInt(Id) = c.Id) AndAlso
                   (Tag Is Nothing OrElse CStr(Tag) = c.Tag) Then Return c
                If recursive AndAlso TypeOf c Is CommandBarPopup Then
                    Dim f As CommandBarControl = CType(c, CommandBarPopup).Controls.Find(Type, Id, Tag, True)
                    If f IsNot Nothing Then Return f
                End If
            Next
            Return Nothing
        End Function

        Friend Sub Remove(c As CommandBarControl)
            List.Remove(c)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class CommandBarControl
        Private ReadOnly mOwner As CommandBarControls
        Friend Sub New(owner As CommandBarControls)
            mOwner = owner
        End Sub
        Public Property Caption As String = ""
        Public Property Tag As String = ""
        Public Property Tooltiptext As String = ""
        Public Property BeginGroup As Boolean
        Public Property Visible As Boolean = True
        Public Property Enabled As Boolean = True
        Public Property Type As MsoControlType
        Public Property Id As Integer = 1
        Public Property OnAction As String

        Public Sub Delete(Optional Temporary As Object = Nothing)
            If mOwner IsNot Nothing Then mOwner.Remove(Me)
        End Sub
    End Class

    Public Delegate Sub _CommandBarButtonEvents_ClickEventHandler(Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

    Partial Public Class CommandBarButton
        Inherits CommandBarControl
        Friend Sub New(owner As CommandBarControls)
            MyBase.New(owner)
        End Sub
        Public Property Style As MsoButtonStyle
        Public Property FaceId As Integer
        Public Property State As MsoButtonState = MsoButtonState.msoButtonUp

        ''' <summary>Built-in tools that exclude each other (the connector tools), or Nothing.</summary>
        Friend ToolGroup As List(Of CommandBarButton)
        ''' <summary>A built-in on/off button (Snap to Grid).</summary>
        Friend IsToggle As Boolean

        Public Event Click As _CommandBarButtonEvents_ClickEventHandler

        ''' <summary>As a user's click: a built-in tool goes down (the others of its group up), a
        ''' built-in toggle flips; then Click is raised with this button.</summary>
        Public Sub Execute()
            Dim cancel As Boolean = False
            ' Office raises Click before the built-in action and skips that action when a handler
            ' sets CancelDefault. This stub changes State first, so the action has already
            ' happened when Click is raised, and it ignores CancelDefault.
            If ToolGroup IsNot Nothing Then
                For Each b As CommandBarButton In ToolGroup
                    b.State = MsoButtonState.msoButtonUp
                Next
                State = MsoButtonState.msoButtonDown
            ElseIf IsToggle Then
                State = If(State = MsoButtonState.msoButtonUp, MsoButtonState.msoButtonDown, MsoButtonState.msoButtonUp)
            End If
            RaiseEvent Click(Me, cancel)
        End Sub
    End Class

    Partial Public Class CommandBarPopup
        Inherits CommandBarControl
        Friend Sub New(owner As CommandBarControls)
            MyBase.New(owner)
            Controls = New CommandBarControls(Me)
        End Sub
        Public ReadOnly Property Controls As CommandBarControls
    End Class

    Partial Public Class ColorFormat
        Public Property RGB As Integer
        Public Property SchemeColor As Integer
        Public Property ObjectThemeColor As Integer
        Public Property TintAndShade As Single
    End Class

    Partial Public Class FillFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property ForeColor As New ColorFormat()
        Public ReadOnly Property BackColor As New ColorFormat()
        Public Property Transparency As Single
        Public Property Pattern As MsoPatternType
        Public Sub Patterned(Pattern As MsoPatternType)
            Me.Pattern = Pattern
        End Sub
    End Class

    Partial Public Class LineFormat
        Public Property Visible As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly Property ForeColor As New ColorFormat()
        Public ReadOnly Property BackColor As New ColorFormat()
        Public Property Weight As Single = 0.75
        Public Property Transparency As Single
        Public Property DashStyle As Integer
        Public Property Style As Integer
        Public Property BeginArrowheadLength As MsoArrowheadLength
        Public Property BeginArrowheadWidth As MsoArrowheadWidth
        Public Property BeginArrowheadStyle As MsoArrowheadStyle
        Public Property EndArrowheadLength As MsoArrowheadLength
        Public Property EndArrowheadWidth As MsoArrowheadWidth
        Public Property EndArrowheadStyle As MsoArrowheadStyle
    End Class

    Partial Public Class ShadowFormat
        Public Property Visible As MsoTriState
    End Class

    Public Enum MsoTriState
        msoFalse = 0
        msoTrue = -1
        msoCTrue = 1
        msoTriStateMixed = -2
        msoTriStateToggle = -3
    End Enum
    Public Enum MsoShapeType
        msoAutoShape = 1
        msoComment = 4
        msoFreeform = 5
        msoLine = 9
        msoTextBox = 17
    End Enum
    Public Enum MsoControlType
        msoControlButton = 1
        msoControlPopup = 10
    End Enum
    Public Enum MsoButtonStyle
        msoButtonAutomatic = 0
        msoButtonIcon = 1
        msoButtonCaption = 2
        msoButtonIconAndCaption = 3
    End Enum
    Public Enum MsoButtonState
        msoButtonUp = 0
        msoButtonDown = -1
    End Enum
    Public Enum MsoAutoShapeType
        msoShapeRectangle = 1
        msoShapeIsoscelesTriangle = 7
        msoShapeOval = 9
        msoShapeArc = 25
        msoShapeRightArrow = 33
        msoShapeExplosion1 = 89
        msoShape16pointStar = 94
        msoShapeFlowchartProcess = 61
        msoShapeFlowchartAlternateProcess = 62
        msoShapeFlowchartDecision = 63
        msoShapeFlowchartData = 64
        msoShapeFlowchartPredefinedProcess = 65
        msoShapeFlowchartInternalStorage = 66
        msoShapeFlowchartDocument = 67
        msoShapeFlowchartMultidocument = 68
        msoShapeFlowchartTerminator = 69
        msoShapeFlowchartPreparation = 70
        msoShapeFlowchartManualInput = 71
        msoShapeFlowchartManualOperation = 72
        msoShapeFlowchartConnector = 73
        msoShapeFlowchartOffpageConnector = 74
        msoShapeFlowchartCard = 75
        msoShapeFlowchartPunchedTape = 76
        msoShapeFlowchartSummingJunction = 77
        msoShapeFlowchartOr = 78
        msoShapeFlowchartCollate = 79
        msoShapeFlowchartSort = 80
        msoShapeFlowchartExtract = 81
        msoShapeFlowchartMerge = 82
        msoShapeFlowchartStoredData = 83
        msoShapeFlowchartDelay = 84
        msoShapeFlowchartSequentialAccessStorage = 85
        msoShapeFlowchartMagneticDisk = 86
        msoShapeFlowchartDirectAccessStorage = 87
        msoShapeFlowchartDisplay = 88
    End Enum
    Public Enum MsoArrowheadLength
        msoArrowheadShort = 1
        msoArrowheadLengthMedium = 2
        msoArrowheadLong = 3
    End Enum
    Public Enum MsoArrowheadStyle
        msoArrowheadNone = 1
        msoArrowheadTriangle = 2
    End Enum
    Public Enum MsoArrowheadWidth
        msoArrowheadNarrow = 1
        msoArrowheadWidthMedium = 2
        msoArrowheadWide = 3
    End Enum
    Public Enum MsoCTPDockPosition
        msoCTPDockPositionLeft = 0
        msoCTPDockPositionTop = 1
        msoCTPDockPositionRight = 2
        msoCTPDockPositionBottom = 3
        msoCTPDockPositionFloating = 4
    End Enum
    Public Enum MsoCTPDockPositionRestrict
        msoCTPDockPositionRestrictNone = 0
        msoCTPDockPositionRestrictNoChange = 1
    End Enum
    Public Enum MsoConnectorType
        msoConnectorStraight = 1
        msoConnectorElbow = 2
        msoConnectorCurve = 3
    End Enum
    Public Enum MsoEditingType
        msoEditingAuto = 0
        msoEditingCorner = 1
    End Enum
    Public Enum MsoSegmentType
        msoSegmentLine = 0
        msoSegmentCurve = 1
    End Enum
    Public Enum MsoFlipCmd
        msoFlipHorizontal = 0
        msoFlipVertical = 1
    End Enum
    Public Enum MsoPatternType
        msoPatternWideUpwardDiagonal = 28
    End Enum
    Public Enum MsoScaleFrom
        msoScaleFromTopLeft = 0
        msoScaleFromMiddle = 1
        msoScaleFromBottomRight = 2
    End Enum
    Public Enum MsoTextOrientation
        msoTextOrientationHorizontal = 1
        msoTextOrientationVertical = 5
    End Enum
End Namespace
