''' <summary>
''' Drives a two-picture tool menu: a narrow strip on the left picks a section, and a wide page
''' picture on the right either offers a finer choice or names a tool to open. Load chooses the
''' opening pair of pictures from formName and sizes the form so its client area fits the right
''' picture. A left-strip click swaps both pictures. A right-picture click goes through the hit
''' tests chosen by myRight, which either move to another page or hand a tool name to
''' modMenu.LoadForm. Every hot area is computed from the form's outer size on each click, so form
''' size and hot areas must change together.
''' </summary>
Public Class frmSelector

  ''' <summary>
  ''' Selects the menu set. Only "By DMAIC" and "By Function" are acted on. Load and
  ''' imgLeft_MouseDown both read it, so it must be set before the form is shown.
  ''' </summary>
  Private formName As String
  ''' <summary>
  ''' The value is stored unchanged, with no check. imgLeft_MouseDown reads it again on every click,
  ''' so changing it after Load switches the strip's band layout but leaves the pictures and title
  ''' that Load already set.
  ''' </summary>
  Public Property PassformName() As String
    Get
      Return formName
    End Get
    Set(ByVal value As String)
      formName = value
    End Set
  End Property


  ''' <summary>
  ''' Name of the resource on show in imgRight ("s01" to "s33"). It is the only state the right-hand
  ''' hit tests read.
  ''' </summary>
  Private myLeft As String
  ''' <summary>
  ''' Written only as a literal, and each time together with the matching picture resource: by Load,
  ''' by every left-strip band, and by the page-switch hot areas in imgRight_MouseDown. VB string
  ''' equality treats Nothing like an empty string, so before the first assignment every page test
  ''' is simply false and nothing throws.
  ''' </summary>
  Private myRight As String

  ''' <summary>
  ''' Runs once, before the form is first shown. It sets the title, picks the opening pictures, pins
  ''' both picture boxes to fixed sizes at the client origin, and then resizes the form around
  ''' imgRight. The outer size it leaves behind is what every fraction in both MouseDown handlers is
  ''' multiplied by.
  ''' </summary>
  Private Sub frmDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    ' If formName was never set, & treats Nothing as an empty string, so the title is just the
    ' fixed prefix followed by a space.
    Me.Text = "Tool Selector " & formName
    ' The frame sizes are Doubles, but the sums built from them are assigned back to the Integer
    ' Width and Height. That needs implicit narrowing to be allowed; because both differences are
    ' whole numbers, no rounding actually happens.
    Dim a, b As Double
    ' Any other formName leaves both images empty and myRight Nothing. Then no branch in either
    ' MouseDown handler matches, and clicks do nothing.
    If formName = "By DMAIC" Then
      ' The DMAIC menu opens on d01 and s01, the same pair its top band shows, so the first view
      ' matches a click on that band.
      imgLeft.Image = My.Resources.Resource1.d01
      imgRight.Image = My.Resources.Resource1.s01
      myLeft = "d01"
      myRight = "s01"
    ElseIf formName = "By Function" Then
      ' The function menu opens on d06 and s06, the same pair as its top band, which places the
      ' right picture in the s06 to s09 tab group from the start.
      imgLeft.Image = My.Resources.Resource1.d06
      imgRight.Image = My.Resources.Resource1.s06
      myLeft = "d06"
      myRight = "s06"
    End If
    ' These sizes repeat the designer values. The form size below is derived from imgRight, so a
    ' different imgRight size here resizes the form and moves every fraction-based hot area with
    ' it.
    imgLeft.Width = 90
    imgLeft.Height = 410
    imgRight.Width = 726
    imgRight.Height = 410
    ' a and b are the frame size: outer size minus client size, so border plus title bar. Adding
    ' them to the image size below makes the client area exactly 726 x 410, the size of imgRight.
    a = Me.Width - Me.ClientSize.Width
    b = Me.Height - Me.ClientSize.Height
    ' Both pictures sit at 0,0. imgLeft was added to Controls first, so it is in front and takes
    ' clicks in the left 90 pixels. No right-image hot area starts left of x = 110.
    imgLeft.Left = 0
    imgRight.Left = 0
    imgLeft.Top = 0
    imgRight.Top = 0
    ' Every hit test multiplies a fraction by Me.Width or Me.Height, the outer size including the
    ' frame, so a different frame thickness moves every hot area. The pixel examples in these
    ' comments are for an outer size of 742 x 448, e.g. 0.1105121293800539 * 742 = 82 and
    ' 0.18303571428571427 * 448 = 82.
    Me.Width = imgRight.Width + a
    ' For example, a frame 16 pixels wide and 38 tall gives 726 + 16 = 742 by 410 + 38 = 448, the
    ' outer size that every worked number in these comments assumes.
    Me.Height = imgRight.Height + b
  End Sub

  ''' <summary>
  ''' Only e.Y is tested: the strip is one column of bands, and each band swaps both images
  ''' together. ElseIf order matters, because a click is taken by the first band whose bounds it
  ''' falls inside.
  ''' </summary>
  Private Sub imgLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles imgLeft.MouseDown
    ' Five bands 82 pixels tall at 742 x 448: Y 0-82, 82-164, 164-246, 246-328 and 328-410. Each
    ' shows a dNN/sNN pair, and the right image becomes that band's 2 x 4 grid page.
    If formName = "By DMAIC" Then
      ' Both tests are strict, so a click exactly on a boundary (Y = 82, 164, ...) or at Y = 0
      ' matches no band and does nothing.
      If e.Y > 0 * Me.Width And e.Y < 0.18303571428571427 * Me.Height Then 'Project Charter, Gantt Chart,SIPOC
        ' Top band, which restores the opening pair. In this handler every lower bound is
        ' multiplied by Me.Width and every upper bound by Me.Height. At 742 x 448 the two meet on
        ' whole pixels, but a frame of another shape moves lower and upper edges by different
        ' amounts, and the ElseIf order then settles any overlap.
        imgLeft.Image = My.Resources.Resource1.d01
        imgRight.Image = My.Resources.Resource1.s01
        myLeft = "d01"
        myRight = "s01"
      ElseIf e.Y > 0.1105121293800539 * Me.Width And e.Y < 0.36607142857142855 * Me.Height Then 'Data Collection Plan,Power and Sample Size ,Fishbone (Manufacturing) 
        ' Y 82 to 164. Page s02 is a grid whose tiles open tools and also lead to the s10 and s12
        ' pages.
        imgLeft.Image = My.Resources.Resource1.d02
        imgRight.Image = My.Resources.Resource1.s02
        myLeft = "d02"
        myRight = "s02"
      ElseIf e.Y > 0.2210242587601078 * Me.Width And e.Y < 0.5491071428571429 * Me.Height Then
        ' Y 164 to 246. Page s03 is a grid whose tiles lead on to s06, s14 and s22 as well as to
        ' tools.
        imgLeft.Image = My.Resources.Resource1.d03
        imgRight.Image = My.Resources.Resource1.s03
        myLeft = "d03"
        myRight = "s03"
      ElseIf e.Y > 0.33153638814016173 * Me.Width And e.Y < 0.7321428571428571 * Me.Height Then
        ' Y 246 to 328, the upper edge from 0.7321428571428571 * 448 = 328. Page s04 is a grid
        ' whose tiles lead to s22, s24 and s25 as well as to tools.
        imgLeft.Image = My.Resources.Resource1.d04
        imgRight.Image = My.Resources.Resource1.s04
        myLeft = "d04"
        myRight = "s04"
      ElseIf e.Y > 0.4420485175202156 * Me.Width And e.Y < 0.9151785714285714 * Me.Height Then
        ' Y 328 to 410, ending at the bottom of the strip, so no click below the fifth band is
        ' possible.
        imgLeft.Image = My.Resources.Resource1.d05
        imgRight.Image = My.Resources.Resource1.s05
        myLeft = "d05"
        myRight = "s05"
      End If
    ElseIf formName = "By Function" Then

      ' Ten bands 41 pixels tall at 742 x 448, e.g. 0.05525606469002695 * 742 = 41 and
      ' 0.09151785714285714 * 448 = 41. The last band ends at 410, the image height, so the whole
      ' strip is covered. The right-hand names do not step with the left: d07 pairs with s10, d08
      ' with s12, and so on. Each opens the lowest-numbered page of a group handled in
      ' imgRight_MouseDown.
      If e.Y > 0 * Me.Width And e.Y < 0.09151785714285714 * Me.Height Then 'description
        ' Y 0 to 41, the same pair that Load sets for this menu.
        imgLeft.Image = My.Resources.Resource1.d06
        imgRight.Image = My.Resources.Resource1.s06
        myLeft = "d06"
        myRight = "s06"

      ElseIf e.Y > 0.05525606469002695 * Me.Width And e.Y < 0.18303571428571427 * Me.Height Then
        ' Y 41 to 82. Page s10 is the first of the two-page s10 and s11 tab group.
        imgLeft.Image = My.Resources.Resource1.d07
        imgRight.Image = My.Resources.Resource1.s10
        myLeft = "d07"
        myRight = "s10"
      ElseIf e.Y > 0.1105121293800539 * Me.Width And e.Y < 0.27455357142857145 * Me.Height Then 'Capabili
        ' Y 82 to 123, for example 0.27455357142857145 * 448 = 123. Page s12 heads the s12 and s13
        ' tab pair.
        imgLeft.Image = My.Resources.Resource1.d08
        imgRight.Image = My.Resources.Resource1.s12
        myLeft = "d08"
        myRight = "s12"
      ElseIf e.Y > 0.16576819407008087 * Me.Width And e.Y < 0.36607142857142855 * Me.Height Then
        ' Y 123 to 164. Page s14 heads the largest tab group, s14 to s21, which has two levels of
        ' tabs.
        imgLeft.Image = My.Resources.Resource1.d09
        imgRight.Image = My.Resources.Resource1.s14
        myLeft = "d09"
        myRight = "s14"
      ElseIf e.Y > 0.2210242587601078 * Me.Width And e.Y < 0.4575892857142857 * Me.Height Then
        ' Y 164 to 205, from 0.2210242587601078 * 742 = 164 and 0.4575892857142857 * 448 = 205.
        ' Page s22 heads the s22 and s23 pair.
        imgLeft.Image = My.Resources.Resource1.d10
        imgRight.Image = My.Resources.Resource1.s22
        myLeft = "d10"
        myRight = "s22"
      ElseIf e.Y > 0.27628032345013476 * Me.Width And e.Y < 0.5491071428571429 * Me.Height Then 'DOE
        ' Y 205 to 246. Page s24 belongs to no tab group, so once it is shown only its card column
        ' responds.
        imgLeft.Image = My.Resources.Resource1.d11
        imgRight.Image = My.Resources.Resource1.s24
        myLeft = "d11"
        myRight = "s24"
      ElseIf e.Y > 0.33153638814016173 * Me.Width And e.Y < 0.640625 * Me.Height Then
        ' Y 246 to 287, for example 0.640625 * 448 = 287. Page s25 heads the three-page group s25
        ' to s27.
        imgLeft.Image = My.Resources.Resource1.d12
        imgRight.Image = My.Resources.Resource1.s25
        myLeft = "d12"
        myRight = "s25"
      ElseIf e.Y > 0.3867924528301887 * Me.Width And e.Y < 0.7321428571428571 * Me.Height Then 'Control Charts
        ' Y 287 to 328. Page s28 heads the s28 to s31 group, whose tabs sit in two columns.
        imgLeft.Image = My.Resources.Resource1.d13
        imgRight.Image = My.Resources.Resource1.s28
        myLeft = "d13"
        myRight = "s28"
      ElseIf e.Y > 0.4420485175202156 * Me.Width And e.Y < 0.8236607142857143 * Me.Height Then
        ' Y 328 to 369. Page s32 is a 2 x 4 grid where every tile opens a tool and none switches
        ' page.
        imgLeft.Image = My.Resources.Resource1.d14
        imgRight.Image = My.Resources.Resource1.s32
        myLeft = "d14"
        myRight = "s32"
      ElseIf e.Y > 0.4973045822102426 * Me.Width And e.Y < 0.9151785714285714 * Me.Height Then
        ' Y 369 to 410. Page s33 is also a grid in which all eight tiles open tools.
        imgLeft.Image = My.Resources.Resource1.d15
        imgRight.Image = My.Resources.Resource1.s33
        myLeft = "d15"
        myRight = "s33"

      End If

    End If
  End Sub


  ''' <summary>
  ''' Either switches the page, by changing imgRight.Image and myRight together, or passes a tool
  ''' name to modMenu.LoadForm. Nothing here closes the selector after a tool is opened. Pages
  ''' s01-s05, s32 and s33 use a 2 x 4 tile grid; every other page uses the side-tab and card layout
  ''' in the Else branch.
  ''' </summary>
  Private Sub imgRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles imgRight.MouseDown
    ' Grid columns at 742 wide: s00 is x 110-400 and s01 is x 410-700. Every comparison is strict,
    ' so the 10-pixel gap between the columns does nothing. Assigning the Double product to an
    ' Integer rounds it.
    Dim s00L As Integer = 0.14824797843665768 * Me.Width
    ' The implicit conversion rounds as CInt does, with halves going to the even neighbour. At 742
    ' wide all four products are already whole numbers, for example 0.5390835579514824 * 742 =
    ' 400.
    Dim s00R As Integer = 0.5390835579514824 * Me.Width
    Dim s01L As Integer = 0.5525606469002695 * Me.Width
    Dim s01R As Integer = 0.9433962264150944 * Me.Width
    ' Grid rows at 448 tall: b03-b06 is y 55-130, b07-b11 is 145-220, b12-b16 is 235-310 and
    ' b17-b21 is 325-400. Clicks in the 15-pixel gaps between rows match nothing. The bNN values
    ' are pixels, not fractions, and that matters where they are reused below.
    Dim b03 As Integer = 0.12276785714285714 * Me.Height
    Dim b06 As Integer = 0.29017857142857145 * Me.Height
    Dim b07 As Integer = 0.3236607142857143 * Me.Height
    Dim b11 As Integer = 0.49107142857142855 * Me.Height
    Dim b12 As Integer = 0.5245535714285714 * Me.Height
    Dim b16 As Integer = 0.6919642857142857 * Me.Height
    Dim b17 As Integer = 0.7254464285714286 * Me.Height
    ' All eight row edges and four column edges are recomputed from the current outer size on
    ' every click, so they always match the size Load set unless the form is resized later.
    Dim b21 As Integer = 0.8928571428571429 * Me.Height
    ' The page name alone decides which hot areas apply, whatever image is on show. So every page
    ' switch must set imgRight.Image and myRight together.
    If myRight = "s01" Then
      ' Tiles are tested in reading order: the b03 to b06 row left then right, followed by the
      ' b07, b12 and b17 rows. No two tiles overlap, so the order never decides between tiles. For
      ' example, a click at X 250, Y 100 lies in the left column and the top row, so it opens the
      ' first tool.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Project Charter")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Gantt Chart")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("SIPOC")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        ' A grid tile can open another page instead of a tool. From here on, clicks are tested
        ' against the s06 side-tab layout, not the grid.
        imgRight.Image = My.Resources.Resource1.s06
        ' Only the right picture changes. imgLeft keeps showing d01 and the strip keeps its DMAIC
        ' bands, so a later click on the top band brings s01 back.
        myRight = "s06"

      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then


      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then

      End If
    ElseIf myRight = "s02" Then
      ' On page s02, a click at X 500, Y 180 falls in the right column and the 145 to 220 row, so
      ' it moves to s10 instead of opening a tool.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Data Collection Plan")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Power and Sample Size")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Fishbone (Manufacturing)")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        imgRight.Image = My.Resources.Resource1.s10
        myRight = "s10"

      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("New Map")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then
        ' This is the same page the function strip opens from its Y 82 to 123 band. Arriving here
        ' from s02 leaves the left picture on d02.
        imgRight.Image = My.Resources.Resource1.s12
        myRight = "s12"

      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then

      End If
    ElseIf myRight = "s03" Then
      ' Page s03 mixes three page links with five tool tiles. The links are the top-left tile to
      ' s06, the row-three left tile to s14 and the bottom-left tile to s22.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        imgRight.Image = My.Resources.Resource1.s06
        myRight = "s06"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("5 Whys")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Normality Test")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Value Add Analysis")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then
        imgRight.Image = My.Resources.Resource1.s14
        myRight = "s14"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Waste Analysis")

      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then
        imgRight.Image = My.Resources.Resource1.s22
        myRight = "s22"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("C and E Matrix")
      End If
    ElseIf myRight = "s04" Then
      ' On page s04, the left column in rows one to three switches page, to s22, s24 and s25. The
      ' bottom-left tile and the whole right column open tools.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        imgRight.Image = My.Resources.Resource1.s22
        myRight = "s22"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Pair-wise Comparison")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        imgRight.Image = My.Resources.Resource1.s24
        myRight = "s24"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Prioritising Solutions")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then
        imgRight.Image = My.Resources.Resource1.s25
        myRight = "s25"
      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Prioritising Solutions")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("FMEA")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("QFD")
      End If

    ElseIf myRight = "s05" Then
      ' On page s05, only the top-left tile, X 110 to 400 and Y 55 to 130, leads anywhere, and it
      ' switches to the s28 group.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        imgRight.Image = My.Resources.Resource1.s28
        myRight = "s28"

      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then


      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then

      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then

      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then


      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then

      End If
    ElseIf myRight = "s32" Then
      ' Page s32 has no page links. Each of its eight tiles passes a tool name, several of which
      ' also appear on the DMAIC grid pages.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("New Map")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("5 Whys")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Mind Mapping")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Value Add Analysis")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Fishbone (Manufacturing)")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Waste Analysis")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("SIPOC")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("FMEA")
      End If
    ElseIf myRight = "s33" Then
      ' Page s33 is laid out the same way as s32: eight tools and no page links.
      If e.X > s00L And e.X < s00R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Gantt Chart")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b03 And e.Y < b06 Then
        modMenu.LoadForm("Prioritising Solutions")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Project Charter")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b07 And e.Y < b11 Then
        modMenu.LoadForm("Pugh Matrix")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Data Collection Plan")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b12 And e.Y < b16 Then
        modMenu.LoadForm("Pair-wise Comparison")
      ElseIf e.X > s00L And e.X < s00R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("C and E Matrix")
      ElseIf e.X > s01L And e.X < s01R And e.Y > b17 And e.Y < b21 Then
        modMenu.LoadForm("QFD")
      End If

    Else
      ' Tab tests run first and may change myRight, and the card tests below read the new value.
      ' One click never does both, because the tab columns (x about 125-200) and the card column
      ' (x 490-715) do not overlap. Group s06-s09 has three tabs at x 130-200: y 65-125 gives s06,
      ' y 190-250 gives s08, and from the scaled b17 (325 at 448 tall) to 385 gives s09. s07 has
      ' no first-level tab of its own.
      If myRight = "s06" Or myRight = "s07" Or myRight = "s08" Or myRight = "s09" Then
        If e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s06
          myRight = "s06"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.42410714285714285 * Me.Height And e.Y < 0.5580357142857143 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s08
          myRight = "s08"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s09
          myRight = "s09"
        End If
        ' Second tab level, read after the first level may have changed myRight. For s06 and s07
        ' it is x 310-380: y 80-110 gives s06 and y 300-330 gives s07. s08 and s09 have no second
        ' level.
        If myRight = "s06" Or myRight = "s07" Then
          If e.X > 0.41778975741239893 * Me.Width And e.X < 0.5121293800539084 * Me.Width And e.Y > 0.17857142857142858 * Me.Height And e.Y < 0.24553571428571427 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s06
            myRight = "s06"
          ElseIf e.X > 0.41778975741239893 * Me.Width And e.X < 0.5121293800539084 * Me.Width And e.Y > 0.6696428571428571 * Me.Height And e.Y < 0.7366071428571429 * Me.Height Then
            ' Page s07 is reached only through this tab. No left-strip band and no grid tile shows
            ' it directly.
            imgRight.Image = My.Resources.Resource1.s07
            myRight = "s07"
          End If
        End If
      ElseIf myRight = "s10" Or myRight = "s11" Then
        If e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s10
          myRight = "s10"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s11
          myRight = "s11"
        End If
      ElseIf myRight = "s12" Or myRight = "s13" Then
        If e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s12
          myRight = "s12"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s13
          myRight = "s13"
        End If
      ElseIf myRight = "s14" Or myRight = "s15" Or myRight = "s16" Or myRight = "s17" Or myRight = "s18" Or myRight = "s19" Or myRight = "s20" Or myRight = "s21" Then
        If e.X > 0.16846361185983827 * Me.Width And e.X < 0.2628032345013477 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s14
          myRight = "s14"
        ElseIf e.X > 0.16846361185983827 * Me.Width And e.X < 0.2628032345013477 * Me.Width And e.Y > 0.42410714285714285 * Me.Height And e.Y < 0.5580357142857143 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s16
          myRight = "s16"
        ElseIf e.X > 0.16846361185983827 * Me.Width And e.X < 0.2628032345013477 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s21
          myRight = "s21"
        End If
        ' s14/s15 second level at x 260-325: y 115-150 gives s14 and y 300-330 gives s15.
        If myRight = "s14" Or myRight = "s15" Then
          If e.X > 0.3504043126684636 * Me.Width And e.X < 0.4380053908355795 * Me.Width And e.Y > 0.25669642857142855 * Me.Height And e.Y < 0.33482142857142855 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s14
            myRight = "s14"
          ElseIf e.X > 0.3504043126684636 * Me.Width And e.X < 0.4380053908355795 * Me.Width And e.Y > 0.6696428571428571 * Me.Height And e.Y < 0.7366071428571429 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s15
            myRight = "s15"
          End If
        ElseIf myRight = "s16" Or myRight = "s17" Or myRight = "s18" Or myRight = "s19" Or myRight = "s20" Then
          If e.X > 0.41778975741239893 * Me.Width And e.X < 0.5188679245283019 * Me.Width And e.Y > 0.25669642857142855 * Me.Height And e.Y < 0.33482142857142855 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s16
            myRight = "s16"
          ElseIf e.X > 0.41778975741239893 * Me.Width And e.X < 0.5188679245283019 * Me.Width And e.Y > 0.4017857142857143 * Me.Height And e.Y < 0.46875 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s17
            myRight = "s17"
          ElseIf e.X > 0.41778975741239893 * Me.Width And e.X < 0.5188679245283019 * Me.Width And e.Y > 0.5357142857142857 * Me.Height And e.Y < 0.6026785714285714 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s18
            myRight = "s18"
          ElseIf e.X > 0.41778975741239893 * Me.Width And e.X < 0.5188679245283019 * Me.Width And e.Y > 0.6696428571428571 * Me.Height And e.Y < 0.7366071428571429 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s19
            myRight = "s19"
          ElseIf e.X > 0.3032345013477089 * Me.Width And e.X < 0.3908355795148248 * Me.Width And e.Y > 0.25669642857142855 * Me.Height And e.Y < 0.33482142857142855 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s16
            myRight = "s16"
          ElseIf e.X > 0.3032345013477089 * Me.Width And e.X < 0.3908355795148248 * Me.Width And e.Y > 0.6696428571428571 * Me.Height And e.Y < 0.7366071428571429 * Me.Height Then
            imgRight.Image = My.Resources.Resource1.s20
            myRight = "s20"
          End If
        End If
      ElseIf myRight = "s22" Or myRight = "s23" Then
        If e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s22
          myRight = "s22"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s23
          myRight = "s23"
        End If
      ElseIf myRight = "s25" Or myRight = "s26" Or myRight = "s27" Then
        If e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > 0.14508928571428573 * Me.Height And e.Y < 0.27901785714285715 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s25
          myRight = "s25"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b12 / 448 * Me.Height And e.Y < 0.6696428571428571 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s26
          myRight = "s26"
        ElseIf e.X > 0.1752021563342318 * Me.Width And e.X < 0.2695417789757412 * Me.Width And e.Y > b17 / 448 * Me.Height And e.Y < 0.859375 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s27
          myRight = "s27"
        End If
      ElseIf myRight = "s28" Or myRight = "s29" Or myRight = "s30" Or myRight = "s31" Then
        If e.X > 0.16846361185983827 * Me.Width And e.X < 0.2560646900269542 * Me.Width And e.Y > 0.16741071428571427 * Me.Height And e.Y < 0.24553571428571427 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s28
          myRight = "s28"
        ElseIf e.X > 0.16846361185983827 * Me.Width And e.X < 0.2560646900269542 * Me.Width And e.Y > 0.78125 * Me.Height And e.Y < 0.8482142857142857 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s31
          myRight = "s31"
        ElseIf e.X > 0.28975741239892183 * Me.Width And e.X < 0.37735849056603776 * Me.Width And e.Y > 0.16741071428571427 * Me.Height And e.Y < 0.24553571428571427 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s28
          myRight = "s28"
        ElseIf e.X > 0.28975741239892183 * Me.Width And e.X < 0.37735849056603776 * Me.Width And e.Y > 0.4017857142857143 * Me.Height And e.Y < 0.46875 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s29
          myRight = "s29"
        ElseIf e.X > 0.28975741239892183 * Me.Width And e.X < 0.37735849056603776 * Me.Width And e.Y > 0.625 * Me.Height And e.Y < b16 / 448 * Me.Height Then
          imgRight.Image = My.Resources.Resource1.s30
          myRight = "s30"
        End If
      End If

      ' Card column x 490-715 with four cards: y 60-130 (scaled b06), 145-215, 230-300 and
      ' 315-385. Inside each card, a small spot at x 693-710 and a few pixels tall is excluded by
      ' the empty Then branch; the rest of the card opens the page's tool. A page with no entry
      ' for a card leaves that card dead. s24 belongs to no tab group above, so on s24 only these
      ' cards respond.
      If e.X > 0.660377358490566 * Me.Width And e.X < 0.9636118598382749 * Me.Width And e.Y > 0.13392857142857142 * Me.Height And e.Y < b06 / 448 * Me.Height Then
        ' Pages with an entry for the first card are s06, s08, s10, s12, s14, s16, s17, s22, s24,
        ' s25, s28, s29 and s31. On any other page, a click here matches nothing.
        If myRight = "s06" Then
          ' In this card the excluded spot is X 693 to 710 and Y 119 to 123 at 742 x 448 (0.265625
          ' * 448 = 119). A click there matches the empty Then, and every other point of the card
          ' falls to Else.
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Descriptive Statistics")
          End If
        ElseIf myRight = "s08" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Time Series Plot")
          End If
        ElseIf myRight = "s10" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Attribute Agreement Analysis")
          End If
        ElseIf myRight = "s12" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Capability Analysis (Normal)")
          End If
        ElseIf myRight = "s14" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("1-Sample Z")
          End If
        ElseIf myRight = "s16" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Test of Equal Variances")
          End If
        ElseIf myRight = "s17" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("2-Sample T")
          End If
        ElseIf myRight = "s22" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Regression (Single Predictor)")
          End If
        ElseIf myRight = "s24" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            ' Page s24 has entries in cards one to three only. Since it has no tabs, these cards
            ' are the only way to act on it.
            modMenu.LoadForm("Create Factorial Design")
          End If
        ElseIf myRight = "s25" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Parametric Distribution Analysis (R)")
          End If
        ElseIf myRight = "s28" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Individuals")
          End If
        ElseIf myRight = "s29" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("Xbar")
          End If
        ElseIf myRight = "s31" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.265625 * Me.Height And e.Y < 0.27455357142857145 * Me.Height Then
          Else
            modMenu.LoadForm("NP")
          End If
        End If
      ElseIf e.X > 0.660377358490566 * Me.Width And e.X < 0.9636118598382749 * Me.Width And e.Y > b07 And e.Y < 0.4799107142857143 * Me.Height Then
        ' Pages with an entry for the second card are s06, s08, s09, s10, s12, s14, s16, s17, s18,
        ' s22, s23, s24, s25, s28, s29 and s31.
        If myRight = "s06" Then
          ' The excluded spot in this card is y 206-211 at 448 tall. The third and fourth cards
          ' use 292-298 and 380-386.
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Histogram")
          End If
        ElseIf myRight = "s08" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Run Chart")
          End If
        ElseIf myRight = "s09" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Scatter Plot")
          End If
        ElseIf myRight = "s10" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Gage R and R")
          End If
        ElseIf myRight = "s12" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Capability Analysis (Between/Within)")
          End If
        ElseIf myRight = "s14" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("1-Sample T")
          End If
        ElseIf myRight = "s16" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Test of Equal Variances")
          End If
        ElseIf myRight = "s17" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Paired T")
          End If
        ElseIf myRight = "s18" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("2-Sample Mann-Whitney")
          End If
        ElseIf myRight = "s22" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Regression (Multiple Predictors)")
          End If
        ElseIf myRight = "s23" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Binary Logistic Regression")
          End If
        ElseIf myRight = "s24" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Analyze Factorial Design")
          End If
        ElseIf myRight = "s25" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Nonparametric Distribution Analysis (R)")
          End If
        ElseIf myRight = "s28" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("Moving Range")
          End If
        ElseIf myRight = "s29" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("R")
          End If
        ElseIf myRight = "s31" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.45982142857142855 * Me.Height And e.Y < 0.47098214285714285 * Me.Height Then
          Else
            modMenu.LoadForm("P")
          End If
        End If
      ElseIf e.X > 0.660377358490566 * Me.Width And e.X < 0.9636118598382749 * Me.Width And e.Y > 0.5133928571428571 * Me.Height And e.Y < 0.6696428571428571 * Me.Height Then
        If myRight = "s06" Then
          ' The excluded spot, Y 292 to 298, sits just above the card's bottom edge at 300.
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Boxplot")
          End If
        ElseIf myRight = "s07" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Pareto Chart")
          End If
        ElseIf myRight = "s08" Then
          ' On s08 this card switches to page s28 instead of opening a tool, so the user lands in
          ' the s28-s31 tab group.
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            imgRight.Image = My.Resources.Resource1.s28
            ' The click has already passed the tab tests, so the s28 group's tabs take effect only
            ' from the next click.
            myRight = "s28"
          End If
        ElseIf myRight = "s09" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Matrix Plot")
          End If
        ElseIf myRight = "s10" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Gage Run Chart")
          End If
        ElseIf myRight = "s12" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Capability Analysis (Weibull)")
          End If
        ElseIf myRight = "s13" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Capability Analysis (Binomial)")
          End If
        ElseIf myRight = "s14" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("1-Sample Sign")
          End If
        ElseIf myRight = "s15" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("1 Proportion")
          End If
        ElseIf myRight = "s16" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Test of Equal Variances")
          End If
        ElseIf myRight = "s17" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("One-Way ANOVA")
          End If
        ElseIf myRight = "s18" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Kruskal-Wallis")
          End If
        ElseIf myRight = "s19" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Correlation")
          End If
        ElseIf myRight = "s20" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("2 Proportions")
          End If
        ElseIf myRight = "s21" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Two-Way ANOVA")
          End If
        ElseIf myRight = "s22" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("General Linear Model")
          End If
        ElseIf myRight = "s23" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Ordinal Logistic Regression")
          End If
        ElseIf myRight = "s24" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Factorial Plots")
          End If
        ElseIf myRight = "s25" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Parametric Distribution Analysis (A)")
          End If
        ElseIf myRight = "s26" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            ' This card is the only one with an entry for s26, so the rest of that page's card
            ' column does nothing.
            modMenu.LoadForm("Accelerated Life Testing")
          End If
        ElseIf myRight = "s29" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("S")
          End If
        ElseIf myRight = "s30" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("Moving Average")
          End If
        ElseIf myRight = "s31" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.6517857142857143 * Me.Height And e.Y < 0.6651785714285714 * Me.Height Then
          Else
            modMenu.LoadForm("C")
          End If
        End If
      ElseIf e.X > 0.660377358490566 * Me.Width And e.X < 0.9636118598382749 * Me.Width And e.Y > 0.703125 * Me.Height And e.Y < 0.859375 * Me.Height Then
        ' Pages with an entry for the fourth card are s06, s07, s09, s10, s11, s13, s14, s15, s18,
        ' s19, s20, s21, s23, s25, s27, s30 and s31.
        If myRight = "s06" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Dotplot")
          End If
        ElseIf myRight = "s07" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Pie Chart")
          End If
        ElseIf myRight = "s09" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Multi-Vari")
          End If
        ElseIf myRight = "s10" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Attribute Gage Study")
          End If
        ElseIf myRight = "s11" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            ' Page s11 has an entry only in this card, so cards one to three do nothing while it
            ' is shown.
            modMenu.LoadForm("Gage Linearity and Bias Study")
          End If
        ElseIf myRight = "s13" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Capability Analysis (Poisson)")
          End If
        ElseIf myRight = "s14" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("1-Sample Wilcoxon")
          End If
        ElseIf myRight = "s15" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Chi-Square Goodness-of-Fit Test")
          End If
        ElseIf myRight = "s18" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Mood's Median Test")
          End If
        ElseIf myRight = "s19" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Covariance")
          End If
        ElseIf myRight = "s20" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Chi-Square and Contingency Tables")
          End If
        ElseIf myRight = "s21" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Friedman")
          End If
        ElseIf myRight = "s23" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Nominal Logistic Regression")
          End If
        ElseIf myRight = "s25" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("Nonparametric Distribution Analysis (A)")
          End If
        ElseIf myRight = "s27" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            ' Page s27 is likewise active only in this card.
            modMenu.LoadForm("Regression with Life Data")
          End If
        ElseIf myRight = "s30" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            modMenu.LoadForm("EWMA")
          End If
        ElseIf myRight = "s31" Then
          If e.X > 0.9339622641509434 * Me.Width And e.X < 0.9568733153638814 * Me.Width And e.Y > 0.8482142857142857 * Me.Height And e.Y < 0.8616071428571429 * Me.Height Then
          Else
            ' This is the last card entry. A page with no branch in the card that was hit, such as
            ' s24 or s28 here, falls through every test, and the click changes nothing.
            modMenu.LoadForm("U")
          End If
        End If
      End If
    End If

  End Sub

End Class
