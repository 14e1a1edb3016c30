''' <summary>
''' Edits and draws a tile map of 39 levels on a 22-unit grid, each level a list of ImageBuffer
''' items in MapList, and exports levels as image files. Keyboard and mouse handlers move a cursor
''' (X, Y) and add, change or delete the item at the cursor in MapList(cLevel). Each edit finds the
''' item by its exact coordinates, copies it out, changes the copy and stores it back, while
''' CheckAround and ClearAround keep the wall values of neighbouring cells matched. A worker thread
''' started at the end of MyBase_Load asks for a repaint about 30 times a second, and
''' pnlDisplay_Paint redraws the current level from MapList using ScrollX, ScrollY and ScaleZoom.
''' RenderBitmap draws one level the same way into a file, and RenderBitmapAmount renders the levels
''' in turn and stacks the files into one picture. MyBase_Load creates the level lists, so it must
''' run before any handler that reads MapList.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' One map item: a tile, a text label or a line, placed by its top-left X and Y. It is a value
    ''' type, so every edit in this form copies an item out of MapList, changes the copy through the
    ''' setters below and writes the copy back at the same index; if the write-back is skipped, the
    ''' change is lost.
    ''' </summary>
    Structure ImageBuffer
        ''' <summary>
        ''' Wall values for each side and corner: 0 is none, 1 draws a white stub out from the tile,
        ''' and 2 adds a red bar across that stub. Shift with a direction key cycles a side through
        ''' 0, 1 and 2 and copies the value to the neighbour's facing side. A move in draw mode sets
        ''' 1.
        ''' </summary>
        Dim X, Y, N, E, S, W, NW, NE, SE, SW As Integer
        ''' <summary>
        ''' True while IImage has been raised by 100 with the tilde key; replacing the tile on such
        ''' an item adds the same 100 to the new index so the state carries over.
        ''' </summary>
        Dim D As Boolean
        ''' <summary>
        ''' Index into MDIMainWindow.Images for tiles. Labels and line items carry -1; paint and
        ''' export test LLine and Message before reaching the tile branch, so that -1 is never used
        ''' as an index.
        ''' </summary>
        Dim IImage As Integer
        ''' <summary>
        ''' Label text; Nothing for tiles and lines. In VB a string compared with Nothing is
        ''' compared with the empty string, so paint and export treat "" the same as no label.
        ''' </summary>
        Dim Message As String
        ''' <summary>
        ''' Point size used when a label is drawn, 8 by default; the semicolon and quote keys keep
        ''' it between 5 and 30.
        ''' </summary>
        Dim FontSize As Integer
        ''' <summary>
        ''' Colour index: -1 means no colour, 0 to 8 pick fixed colours, and any other value falls
        ''' through to white, or to silver and white for a tile's ring. It sets the ring for tiles,
        ''' the brush for labels and the pen for lines.
        ''' </summary>
        Dim Aurora As Integer
        ''' <summary>
        ''' 0 for tiles and labels. Values 1 to 10 select one of ten line shapes through the cell
        ''' centre; B steps the shape up, N steps it down, and leaving the range deletes the item.
        ''' </summary>
        Dim LLine As Integer

        ''' <summary>
        ''' With only X, Y and IImage given, the result is a plain tile: no walls, Aurora -1, an
        ''' 8-point font and no line. A parameterless New ImageBuffer() does not run this
        ''' constructor and zeroes every field, Aurora and FontSize included.
        ''' </summary>
        Public Sub New(ByVal X As Integer, ByVal Y As Integer, ByVal IImage As Integer, Optional ByVal Message As String = Nothing, Optional ByVal D As Boolean = False, Optional ByVal N As Integer = 0, Optional ByVal E As Integer = 0, Optional ByVal S As Integer = 0, Optional ByVal W As Integer = 0, Optional ByVal Aurora As Integer = -1, Optional ByVal FontSize As Integer = 8, Optional ByVal NW As Integer = 0, Optional ByVal NE As Integer = 0, Optional ByVal SW As Integer = 0, Optional ByVal SE As Integer = 0, Optional ByVal LLine As Integer = 0)
            Me.X = X
            Me.Y = Y
            Me.IImage = IImage
            Me.Message = Message
            Me.N = N
            Me.E = E
            Me.S = S
            Me.W = W
            Me.NW = NW
            Me.NE = NE
            Me.SW = SW
            Me.SE = SE
            Me.D = D
            Me.Aurora = Aurora
            Me.FontSize = FontSize
            Me.LLine = LLine
        End Sub

        ''' <summary>
        ''' Each setter changes one field of the copy it is called on; the caller still has to store
        ''' that copy back into MapList.
        ''' </summary>
        Public Sub ImageChange(ByVal Iimage As Integer)
            Me.IImage = Iimage
        End Sub

        Public Sub FontS(ByVal FontSize As Integer)
            Me.FontSize = FontSize
        End Sub

        Public Sub North(ByVal N As Integer)
            Me.N = N
        End Sub

        Public Sub South(ByVal S As Integer)
            Me.S = S
        End Sub

        Public Sub East(ByVal E As Integer)
            Me.E = E
        End Sub

        Public Sub West(ByVal W As Integer)
            Me.W = W
        End Sub

        Public Sub NorthWest(ByVal NW As Integer)
            Me.NW = NW
        End Sub

        Public Sub NorthEast(ByVal NE As Integer)
            Me.NE = NE
        End Sub

        Public Sub SouthWest(ByVal SW As Integer)
            Me.SW = SW
        End Sub

        Public Sub SouthEast(ByVal SE As Integer)
            Me.SE = SE
        End Sub

        Public Sub Line(ByVal LLine As Integer)
            Me.LLine = LLine
        End Sub

        Public Sub DownUp(ByVal D As Boolean)
            Me.D = D
        End Sub

        Public Sub Aura(ByVal Aurora As Integer)
            Me.Aurora = Aurora
        End Sub

    End Structure

    ''' <summary>
    ''' Thirty-nine level lists, indices 0 to 38. The level number shown to the user is the index
    ''' minus 19, so index 19 is level 0 and levels run from -19 to 19. The lists are created in
    ''' MyBase_Load; until then every slot is Nothing.
    ''' </summary>
    Public MapList(38) As List(Of ImageBuffer)
    Public OpenFile As String = Nothing
    ''' <summary>
    ''' Name passed to MDIMainWindow.LoadImages each time this form is activated.
    ''' </summary>
    Public CImages As String = "Ember"
    ''' <summary>
    ''' Index into MapList of the level being edited, drawn and swapped; MyBase_Load sets it to 19.
    ''' </summary>
    Public cLevel As Integer
    ''' <summary>
    ''' One stored toolbox index for each digit key 0 to 9. Shift with a digit stores the current
    ''' selection in that slot, and the plain digit recalls it.
    ''' </summary>
    Public KeyNum(9) As Integer
    ''' <summary>
    ''' Set True at the end of MyBase_Load; frmMain_Activated invalidates the panel only when it is
    ''' True.
    ''' </summary>
    Public SizeMode As Boolean = False
    ''' <summary>
    ''' Toolbox position that the wheel and the period and comma keys step from. The shown code
    ''' writes it only at the two wrap points and otherwise just reads it.
    ''' </summary>
    Public ToolDockInteger As Integer = 0
    ''' <summary>
    ''' Zoom factor applied through ScaleTransform in paint and export; mouse positions are divided
    ''' by it to get map units.
    ''' </summary>
    Public ScaleZoom As Single = 1.0
    Public Modified As Boolean = False
    ''' <summary>
    ''' Cursor cell in map units. It starts at 1,1, the keys move it by 22 and the mouse snaps it to
    ''' 22 times a cell number plus 1, so it is always 1 more than a multiple of 22 and never 0.
    ''' </summary>
    Public X, Y As Integer
    ''' <summary>
    ''' Offset in map units added to every item's position when painting; it starts at half the form
    ''' size minus 22, so cell 1,1 appears near the middle of the view.
    ''' </summary>
    Public ScrollX, ScrollY As Integer
    ''' <summary>
    ''' Form size as last recorded, used by the resize and move handlers to work out how far the
    ''' view must shift.
    ''' </summary>
    Public wHeight, wWidth As Integer
    ''' <summary>
    ''' Anchor for right-button panning; 0,0 means no drag is under way.
    ''' </summary>
    Dim DragX, DragY As Integer
    ''' <summary>
    ''' When True, movement keys place the selected tile on empty cells and mark a wall on the cell
    ''' just left; Insert and a middle click toggle it.
    ''' </summary>
    Private DrawMode As Boolean = True
    ''' <summary>
    ''' Stopwatch.Frequency is ticks per second, so this is the tick count of one thirtieth of a
    ''' second; at 10,000,000 ticks a second it would be 333,333.3 ticks.
    ''' </summary>
    Private FPSInterval As Double = Stopwatch.Frequency / 30
    Private FPSLimiter As New Stopwatch
    ''' <summary>
    ''' CTicks is the current timestamp and PTicks the time of the last repaint request; PTicks
    ''' starts at 0, so the first check in RepaintLoop passes at once.
    ''' </summary>
    Private CTicks As Long
    Private PTicks As Long
    ''' <summary>
    ''' Runs RepaintLoop. It is started once, at the end of MyBase_Load, and a Thread object cannot
    ''' be started a second time, so Load must not run twice on the same form.
    ''' </summary>
    Private FPSThread As New Threading.Thread(AddressOf RepaintLoop)

    ''' <summary>
    ''' Runs on FPSThread until the form is disposed or the panel's handle is gone, handing the
    ''' panel's Invalidate to the UI thread once per frame interval; the thread itself neither
    ''' pumps messages nor touches the panel. Sleep(1) keeps the loop from spinning between checks.
    ''' </summary>
    Public Sub RepaintLoop()
        Do Until Me.IsDisposed OrElse Not pnlDisplay.IsHandleCreated
            CTicks = Stopwatch.GetTimestamp
            If (CTicks >= PTicks + FPSInterval) Then
                ' Taking a fresh timestamp, rather than adding FPSInterval to PTicks, means a late
                ' pass does not set off a burst of catch-up repaints.
                PTicks = Stopwatch.GetTimestamp
                Try
                    ' BeginInvoke queues Invalidate and returns without waiting, so this thread
                    ' never blocks on painting.
                    pnlDisplay.BeginInvoke(New MethodInvoker(AddressOf pnlDisplay.Invalidate))
                Catch ex As InvalidOperationException
                    ' The handle went away between the loop's check and this call.
                    Exit Do
                End Try
            End If
            ' Sleeping one millisecond per pass means the timestamp is read many times per frame
            ' interval without keeping a core busy.
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Handles every editing key in three stages. First, Shift with a direction key edits walls at
    ''' the cursor, while an unshifted direction key moves the cursor one cell. Second, one ElseIf
    ''' chain handles the action keys and ends with tile placement. Third, in draw mode, a wall is
    ''' marked on the cell just left. up records that a movement key or Space was pressed; pX and pY
    ''' keep the cursor from before the move for the third stage.
    ''' </summary>
    Public Sub SendKeyPress(ByVal e As KeyEventArgs)
        Dim up As Boolean = False
        Dim imgBuffer As New ImageBuffer()
        ' Set for every key, including keys that change nothing on the map, such as Home or a
        ' digit recall.
        Modified = True
        Dim pX As Integer = X
        Dim pY As Integer = Y
        If e.Shift = True Then
            ' FirstOrDefault returns a zeroed ImageBuffer when no item sits at the cursor. Cursor
            ' coordinates are never 0, so nonzero X and Y mean a real item was found. Every path
            ' that adds an item first checks that the cell is empty, so at most one item occupies
            ' a cell.
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()

            If tmp.X <> 0 And tmp.Y <> 0 Then
                ' IndexOf compares structures field by field, so it finds the stored item that tmp
                ' was copied from; pos is where the edited copy goes back at the end of this
                ' branch.
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)
                ' Each direction key cycles one side through 0, 1, 2 and back to 0. It reads both
                ' this cell's side and, through CheckAround, the neighbour's facing side, and then
                ' ClearAround writes the same new value to that neighbour so both halves of the
                ' wall match. Direction codes: 1 S, 2 N, 3 W, 4 E, 5 SE, 6 SW, 7 NW, 8 NE.
                If e.KeyCode = Keys.W Then
                    ' Example: with N = 0 and S = 0 on the cell above, N and that cell's S both
                    ' become 1. The next press sees N = 1 and sets both to 2, and a third press
                    ' finds neither at 1, so both go back to 0. If only the neighbour shows 1, the
                    ' next press takes both to 2.
                    If imgBuffer.N = 0 And CheckAround(X, Y, 2) = 0 Then
                        imgBuffer.North(1)
                        ClearAround(X, Y, 2, 1)
                    Else
                        If imgBuffer.N = 1 Or CheckAround(X, Y, 2) = 1 Then
                            imgBuffer.North(2)
                            ClearAround(X, Y, 2, 2)
                        Else
                            ' Reached when neither side is 1 and they are not both 0, for example
                            ' when this side is 2. ClearAround's default value of 0 resets the
                            ' neighbour.
                            imgBuffer.North(0)
                            ClearAround(X, Y, 2)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.S Then
                    ' The same cycle for the south side, paired with the north side of the cell
                    ' below (code 1).
                    If imgBuffer.S = 0 And CheckAround(X, Y, 1) = 0 Then
                        imgBuffer.South(1)
                        ClearAround(X, Y, 1, 1)
                    Else
                        If imgBuffer.S = 1 Or CheckAround(X, Y, 1) = 1 Then
                            imgBuffer.South(2)
                            ClearAround(X, Y, 1, 2)
                        Else
                            imgBuffer.South(0)
                            ClearAround(X, Y, 1)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.A Then
                    ' The same cycle for the west side, paired with the east side of the cell to
                    ' the left (code 3).
                    If imgBuffer.W = 0 And CheckAround(X, Y, 3) = 0 Then
                        imgBuffer.West(1)
                        ClearAround(X, Y, 3, 1)
                    Else
                        If imgBuffer.W = 1 Or CheckAround(X, Y, 3) = 1 Then
                            imgBuffer.West(2)
                            ClearAround(X, Y, 3, 2)
                        Else
                            imgBuffer.West(0)
                            ClearAround(X, Y, 3)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.D Then
                    ' The same cycle for the east side, paired with the west side of the cell to
                    ' the right (code 4).
                    If imgBuffer.E = 0 And CheckAround(X, Y, 4) = 0 Then
                        imgBuffer.East(1)
                        ClearAround(X, Y, 4, 1)
                    Else
                        If imgBuffer.E = 1 Or CheckAround(X, Y, 4) = 1 Then
                            imgBuffer.East(2)
                            ClearAround(X, Y, 4, 2)
                        Else
                            imgBuffer.East(0)
                            ClearAround(X, Y, 4)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.Q Then
                    ' Q handles the upper-left corner, paired with the lower-right corner of the
                    ' cell diagonally up and left (code 7).
                    If imgBuffer.NW = 0 And CheckAround(X, Y, 7) = 0 Then
                        imgBuffer.NorthWest(1)
                        ClearAround(X, Y, 7, 1)
                    Else
                        If imgBuffer.NW = 1 Or CheckAround(X, Y, 7) = 1 Then
                            imgBuffer.NorthWest(2)
                            ClearAround(X, Y, 7, 2)
                        Else
                            imgBuffer.NorthWest(0)
                            ClearAround(X, Y, 7)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.C Then
                    ' C handles the lower-right corner, paired with the upper-left corner of the
                    ' cell down and right (code 5).
                    If imgBuffer.SE = 0 And CheckAround(X, Y, 5) = 0 Then
                        imgBuffer.SouthEast(1)
                        ClearAround(X, Y, 5, 1)
                    Else
                        If imgBuffer.SE = 1 Or CheckAround(X, Y, 5) = 1 Then
                            imgBuffer.SouthEast(2)
                            ClearAround(X, Y, 5, 2)
                        Else
                            imgBuffer.SouthEast(0)
                            ClearAround(X, Y, 5)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.E Then
                    ' E handles the upper-right corner, paired with the lower-left corner of the
                    ' cell up and right (code 8).
                    If imgBuffer.NE = 0 And CheckAround(X, Y, 8) = 0 Then
                        imgBuffer.NorthEast(1)
                        ClearAround(X, Y, 8, 1)
                    Else
                        If imgBuffer.NE = 1 Or CheckAround(X, Y, 8) = 1 Then
                            imgBuffer.NorthEast(2)
                            ClearAround(X, Y, 8, 2)
                        Else
                            imgBuffer.NorthEast(0)
                            ClearAround(X, Y, 8)
                        End If
                    End If
                ElseIf e.KeyCode = Keys.Z Then
                    ' Z handles the lower-left corner, paired with the upper-right corner of the
                    ' cell down and left (code 6).
                    If imgBuffer.SW = 0 And CheckAround(X, Y, 6) = 0 Then
                        imgBuffer.SouthWest(1)
                        ClearAround(X, Y, 6, 1)
                    Else
                        If imgBuffer.SW = 1 Or CheckAround(X, Y, 6) = 1 Then
                            imgBuffer.SouthWest(2)
                            ClearAround(X, Y, 6, 2)
                        Else
                            imgBuffer.SouthWest(0)
                            ClearAround(X, Y, 6)
                        End If
                    End If
                End If

                ' Stores the edited copy over the original. ClearAround has already stored the
                ' neighbour, so without this line the two halves of the wall would differ.
                MapList(cLevel)(pos) = imgBuffer
            End If
        Else
            'move the cursor
            If (e.KeyCode = Keys.W) Then
                ' Y grows downward, so W moves up and S moves down. A and D move left and right,
                ' and Q, E, Z and C move diagonally, always by exactly one 22-unit cell. Space
                ' does not move the cursor but sets up so that the placing branch runs.
                Y -= 22
                up = True
            ElseIf (e.KeyCode = Keys.S) Then
                Y += 22
                up = True
            ElseIf (e.KeyCode = Keys.A) Then
                X -= 22
                up = True
            ElseIf (e.KeyCode = Keys.D) Then
                X += 22
                up = True
            ElseIf (e.KeyCode = Keys.Q) Then
                X -= 22
                Y -= 22
                up = True
            ElseIf (e.KeyCode = Keys.E) Then
                X += 22
                Y -= 22
                up = True
            ElseIf (e.KeyCode = Keys.Z) Then
                X -= 22
                Y += 22
                up = True
            ElseIf (e.KeyCode = Keys.C) Then
                X += 22
                Y += 22
                up = True
            ElseIf (e.KeyCode = Keys.Space) Then
                up = True
            End If
        End If

        ' A separate chain from the one above, so it runs for shifted and unshifted keys alike;
        ' Shift with a digit reaches the store branch further down this way.
        If (e.KeyCode = Keys.Delete) Then
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            ' If nothing is at the cursor, tmp is the zeroed default. ClearAround with direction 0
            ' and the default value resets the facing wall of all eight neighbours to 0.
            MapList(cLevel).Remove(tmp)
            ClearAround(X, Y)
        ElseIf (e.KeyCode = Keys.Home) Then
            ' Re-reads the form size before centring, so the offsets match the current window and
            ' cell 1,1 returns near the middle of the view.
            wHeight = Me.Height
            wWidth = Me.Width
            ScrollX = wWidth / 2 - 22
            ScrollY = wHeight / 2 - 22
        ElseIf (e.KeyCode = Keys.End) Then
            ' Only the zoom goes back to 1; the scroll position is kept. The label shows 100%.
            ScaleZoom = 1.0
            MDIMainWindow.ToolDockForm.aSizeLabel.Text = (ScaleZoom * 100) & "%"
        ElseIf (e.KeyCode = Keys.M) Then
            'send the chosen map image to the next level or "array position"
            Dim moveResponse As String = InputBox("Please input the level you'd wish to swap the current level to:", "Swap Levels?")

            ' InputBox returns an empty string on cancel, and VB compares a string with Nothing as
            ' if with "", so cancelling or entering nothing changes nothing.
            If (moveResponse <> Nothing) Then
                If (IsNumeric(moveResponse)) Then
                    ' Level numbers -19 to 19 become indices 0 to 38 by adding 19; for example,
                    ' level 3 goes to index 22.
                    If (CDbl(moveResponse) >= -19 And CDbl(moveResponse) <= 19) Then

                        ' Swaps the two lists and moves cLevel to the new index, so the view still
                        ' shows the same content under its new number, and the content that was
                        ' there moves to the old index. Adding 19 to the text relies on VB
                        ' converting the string to a number.
                        Dim tmpM = MapList((moveResponse + 19))
                        MapList((moveResponse + 19)) = MapList(cLevel)
                        MapList(cLevel) = tmpM
                        cLevel = (moveResponse + 19)

                        'update the aLabel text to reflect the level
                        MDIMainWindow.ToolDockForm.aLabel.Text = moveResponse
                    Else
                        ' The message box sits between DrawChild(False) and DrawChild(True); both
                        ' error paths use the same pair.
                        MDIMainWindow.DrawChild(False)
                        MsgBox("Please select a value from -19 to 19!")
                        MDIMainWindow.DrawChild(True)
                    End If
                Else
                    MDIMainWindow.DrawChild(False)
                    MsgBox("Please select a value from -19 to 19!")
                    MDIMainWindow.DrawChild(True)
                End If
            End If
        ElseIf (e.KeyCode = Keys.Oemplus) Then
            ' Both size keys are passed straight to MDIMainWindow.
            MDIMainWindow.ESizeModeUp()
        ElseIf (e.KeyCode = Keys.OemMinus) Then
            MDIMainWindow.ESizeModeDown()
        ElseIf (e.KeyCode = Keys.OemSemicolon) Then
            'make the font smaller
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)
                ' Works on any item at the cursor, but only labels are drawn with FontSize. Each
                ' press lowers it by one point, down to 5.
                If imgBuffer.FontSize > 5 Then imgBuffer.FontS(imgBuffer.FontSize - 1)

                MapList(cLevel)(pos) = imgBuffer
            End If
        ElseIf (e.KeyCode = Keys.OemQuotes) Then
            'make the font bigger
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)
                ' Each press raises it by one point, up to 30.
                If imgBuffer.FontSize < 30 Then imgBuffer.FontS(imgBuffer.FontSize + 1)

                MapList(cLevel)(pos) = imgBuffer
            End If
        ElseIf (e.KeyCode = Keys.Oemtilde) Then
            'flip to the next or auto reset to the beginning
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)

                ' Toggles between the image index and the index plus 100, with D recording which
                ' one is in force; for example, 7 becomes 107 with D True, and a second press
                ' returns it to 7.
                If imgBuffer.D = False Then

                    imgBuffer.ImageChange((imgBuffer.IImage + 100))
                    imgBuffer.DownUp(True)
                Else
                    imgBuffer.ImageChange((imgBuffer.IImage - 100))
                    imgBuffer.DownUp(False)
                End If

                MapList(cLevel)(pos) = imgBuffer
            End If
        ElseIf (e.KeyCode = Keys.L) Then
            'permanantly add a label
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            ' Labels are created only on empty cells, with IImage -1, the default Aurora of -1
            ' (drawn white) and an 8-point font; an empty or cancelled entry adds nothing.
            If tmp.X = 0 And tmp.Y = 0 Then
                Dim response As String = InputBox("Enter a label", "Input Label", "")
                If response <> "" Then
                    MapList(cLevel).Add(New ImageBuffer(X, Y, -1, response))
                End If
            End If
        ElseIf (e.KeyCode = Keys.B) Then
            ' On an empty cell B adds a line item with shape 1. On a line item each press raises
            ' the shape, and going past 10 deletes the item and resets the neighbours' walls, so
            ' the cycle is shapes 1 to 10 and then gone. Tiles and labels, with LLine 0, are not
            ' touched.
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            'temporary floor hatching
            If tmp.X = 0 And tmp.Y = 0 Then
                ' LLine is the last constructor argument; every other argument is passed at its
                ' default.
                MapList(cLevel).Add(New ImageBuffer(X, Y, -1, Nothing, False, 0, 0, 0, 0, -1, 8, 0, 0, 0, 0, 1))
            ElseIf tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)

                If imgBuffer.LLine <> 0 Then
                    imgBuffer.Line(imgBuffer.LLine + 1)
                    ' The copy has the new shape, but tmp still holds the stored value, which is
                    ' what Remove has to match in the list.
                    If imgBuffer.LLine = 11 Then
                        MapList(cLevel).Remove(tmp)
                        ClearAround(X, Y)
                    Else
                        MapList(cLevel)(pos) = imgBuffer
                    End If
                End If
            End If
        ElseIf (e.KeyCode = Keys.N) Then
            'temporary floor hatching
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            ' Mirror of B: a new line starts at shape 10, each press lowers it, and reaching 0
            ' deletes it.
            If tmp.X = 0 And tmp.Y = 0 Then
                MapList(cLevel).Add(New ImageBuffer(X, Y, -1, Nothing, False, 0, 0, 0, 0, -1, 8, 0, 0, 0, 0, 10))
            ElseIf tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)

                If imgBuffer.LLine <> 0 Then
                    imgBuffer.Line(imgBuffer.LLine - 1)
                    ' As with B, Remove is given tmp, the unchanged stored value, not the
                    ' decremented copy.
                    If imgBuffer.LLine = 0 Then
                        MapList(cLevel).Remove(tmp)
                        ClearAround(X, Y)
                    Else
                        MapList(cLevel)(pos) = imgBuffer
                    End If
                End If
            End If
        ElseIf (e.KeyCode = Keys.OemPeriod) Then
            'go down the toolbox and cycle through the images, from 1 to end
            If ToolDockInteger = (MDIMainWindow.ToolDockForm.imageAmount - 1) Then
                ' Wraps from the last toolbox index, imageAmount - 1, to 0 by setting -1 before
                ' adding 1. With 40 images, position 39 gives SSelect(0), while position 12 gives
                ' SSelect(13).
                ToolDockInteger = -1
            End If
            MDIMainWindow.ToolDockForm.SSelect(ToolDockInteger + 1)
        ElseIf (e.KeyCode = Keys.OemComma) Then
            'go up the toolbox and cycle through the images from the end to 1
            If ToolDockInteger = 0 Then
                ' Wraps from 0 to the last index by setting imageAmount before subtracting 1; with
                ' 40 images, position 0 gives SSelect(39).
                ToolDockInteger = MDIMainWindow.ToolDockForm.imageAmount
            End If
            MDIMainWindow.ToolDockForm.SSelect(ToolDockInteger - 1)
        ElseIf (e.KeyCode = Keys.OemOpenBrackets) Then
            'aurora increasing
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)
                ' Tiles and lines cycle from -1 (no colour) through 0 to 9 and back to -1: at 9
                ' the value is set to -2, so adding 1 gives -1. Labels skip -1 on the way up,
                ' going from 9 to 0.
                If imgBuffer.Message = Nothing Then
                    If imgBuffer.Aurora = 9 Then
                        imgBuffer.Aurora = -2
                    End If
                    imgBuffer.Aura(imgBuffer.Aurora + 1)
                    MapList(cLevel)(pos) = imgBuffer
                Else
                    'the text label has a higher auora value than an image
                    If imgBuffer.Aurora = 9 Then
                        imgBuffer.Aurora = -1
                    End If
                    imgBuffer.Aura(imgBuffer.Aurora + 1)
                    MapList(cLevel)(pos) = imgBuffer
                End If
            End If
        ElseIf (e.KeyCode = Keys.OemCloseBrackets) Then
            'aurora decreasing
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)
                ' Decreasing runs the other way. Tiles and lines go from 0 to -1, and from -1 to 9
                ' by setting 10 first. Labels go from -1 to 8 by setting 9 first.
                If imgBuffer.Message = Nothing Then
                    If imgBuffer.Aurora = -1 Then
                        imgBuffer.Aurora = 10
                    End If
                    imgBuffer.Aura(imgBuffer.Aurora - 1)
                    MapList(cLevel)(pos) = imgBuffer
                Else
                    'the text label has a higher auora value than an image
                    If imgBuffer.Aurora = -1 Then
                        imgBuffer.Aurora = 9
                    End If
                    imgBuffer.Aura(imgBuffer.Aurora - 1)
                    MapList(cLevel)(pos) = imgBuffer
                End If
            End If
        ElseIf (e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9) Then
            ' This yields the digit 0 to 9 as the KeyNum slot. Shift stores the current toolbox
            ' selection in the slot; a plain digit recalls it.
            Dim num As Integer = e.KeyCode - Keys.D0

            If e.Shift Then
                KeyNum(num) = MDIMainWindow.ToolDockForm.selectedIndex
            Else
                MDIMainWindow.ToolDockForm.SSelect(KeyNum(num))
            End If
        ElseIf (e.KeyCode = Keys.Prior) Then
            MDIMainWindow.EPageUp()
        ElseIf (e.KeyCode = Keys.Next) Then
            MDIMainWindow.EPageDown()

        ElseIf (e.KeyCode = Keys.Insert) Then
            ' Middle click toggles the same flag.
            If DrawMode = True Then
                DrawMode = False
            Else
                DrawMode = True
            End If

            'draw out an item
        ElseIf (DrawMode = True And up = True) Or e.KeyCode = Keys.Space Then
            ' Reached for a movement key in draw mode, or for Space in any mode, because no
            ' earlier branch of this chain matches those keys. An empty cell gets a new tile with
            ' the toolbox selection. An occupied cell changes only on Space, so moving across
            ' existing items leaves them alone.
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X = 0 And tmp.Y = 0 Then
                MapList(cLevel).Add(New ImageBuffer(X, Y, MDIMainWindow.ToolDockForm.selectedIndex))
            ElseIf tmp.X <> 0 And tmp.Y <> 0 And e.KeyCode = Keys.Space Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)

                ' A raised item (D True) gets the new index plus 100, so the raise carries over to
                ' the new tile.
                If imgBuffer.D = False Then
                    imgBuffer.ImageChange(MDIMainWindow.ToolDockForm.selectedIndex)
                Else
                    imgBuffer.ImageChange(MDIMainWindow.ToolDockForm.selectedIndex + 100)
                End If

                MapList(cLevel)(pos) = imgBuffer
            End If
        End If

        ' Marks a wall on the cell the cursor just left, on the side it left through, so a path of
        ' placed tiles gets joining wall marks. Only the previous cell changes, and only a side
        ' still at 0, so a 2 set with Shift is kept.
        If (DrawMode = True And up = True And e.KeyCode <> Keys.Space) Then
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = pX And xy.Y = pY).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then

                Dim pos = MapList(cLevel).IndexOf(tmp)
                imgBuffer = MapList(cLevel)(pos)

                'determines the walls around an object
                'N - top straight line
                'E - right straight line
                'S - bottom straight line
                'W - left straight line
                'NE - inner corner of the top and right of the image (upper right)
                'SE - inner corner of the bottom and right of the image (bottom right)
                'SW - inner corner of the bottom and left of the image (bottom left)
                'NW - inner corner of the top and left of the image (upper left)

                '---- determines the walls the new cursor makes when placing objects and clearing walls around these positions
                If pX <> X And pY <> Y Then 'the cursor position was altered in two directions
                    ' Both coordinates changed, so the move was diagonal; for example, going from
                    ' 23,23 to 1,1 with Q sets NW on the old cell.
                    If X <= pX And Y <= pY Then
                        If imgBuffer.NW = 0 Then imgBuffer.NorthWest(1)
                    ElseIf X > pX And Y <= pY Then
                        If imgBuffer.NE = 0 Then imgBuffer.NorthEast(1)
                    ElseIf X <= pX And Y > pY Then
                        If imgBuffer.SW = 0 Then imgBuffer.SouthWest(1)
                    ElseIf X > pX And Y > pY Then
                        If imgBuffer.SE = 0 Then imgBuffer.SouthEast(1)
                    End If
                Else 'the cursor position stayed consistent in one direction
                    ' A straight move; for example, going from 23,23 to 45,23 with D sets E on the
                    ' old cell.
                    If pX <> X Then
                        If X <= pX Then
                            If imgBuffer.W = 0 Then imgBuffer.West(1)
                        Else
                            If imgBuffer.E = 0 Then imgBuffer.East(1)
                        End If
                    Else
                        If Y <= pY Then
                            If imgBuffer.N = 0 Then imgBuffer.North(1)
                        Else
                            If imgBuffer.S = 0 Then imgBuffer.South(1)
                        End If
                    End If
                End If

                ' Writes the previous cell back; the wall mark exists only on this copy until
                ' then.
                MapList(cLevel)(pos) = imgBuffer
            End If
        End If
    End Sub

    Private Sub pnlDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles pnlDisplay.KeyDown, Me.KeyDown
        ' Registered for both the panel's and the form's KeyDown, so keys reach SendKeyPress
        ' whichever of the two raises the event.
        SendKeyPress(e)
    End Sub

    Private Sub MyBase_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Sizes the form to the MDI parent's client area, maximised and without its window
        ' buttons, then centres the view, puts the cursor on cell 1,1, creates the level lists and
        ' presets the digit slots. The repaint thread is started last, after the lists exist.
        Me.Icon = ParentForm.Icon
        Me.Size = MdiParent.ClientSize
        Me.Location = New Point(0, 0)
        Me.WindowState = FormWindowState.Maximized
        Me.ControlBox = False
        Me.MinimizeBox = False
        Me.MaximizeBox = False

        wHeight = Me.Height
        wWidth = Me.Width

        ' Assigning the halved size to an Integer rounds; a width of 1001 gives 500.5 - 22 =
        ' 478.5, which is stored as 478 by VB's round-half-to-even conversion.
        ScrollX = wWidth / 2 - 22
        ScrollY = wHeight / 2 - 22

        ' Every later cursor position is this 1 plus a multiple of 22.
        X = 1
        Y = 1

        DragX = 0
        DragY = 0

        For i = 0 To UBound(MapList)
            MapList(i) = New List(Of ImageBuffer)
        Next

        ' Index 19 is level 0, the middle of the -19 to 19 range.
        cLevel = 19

        ' With more than 32 loaded images, the digit keys start with a fixed set of toolbox
        ' indices; otherwise every slot recalls index 0.
        If (MDIMainWindow.Images.Count > 32) Then
            'just to reflect the tileset's layout
            KeyNum(1) = 24
            KeyNum(2) = 20
            KeyNum(3) = 25
            KeyNum(4) = 26
            KeyNum(5) = 31
            KeyNum(6) = 30
            KeyNum(7) = 1
            KeyNum(8) = 0

            KeyNum(9) = 32
            KeyNum(0) = 19
        Else
            KeyNum(1) = 0
            KeyNum(2) = 0
            KeyNum(3) = 0
            KeyNum(4) = 0
            KeyNum(5) = 0
            KeyNum(6) = 0
            KeyNum(7) = 0
            KeyNum(8) = 0

            KeyNum(9) = 0
            KeyNum(0) = 0
        End If

        SizeMode = True

        ' The level and zoom labels are shown before the thread starts requesting repaints.
        RefreshToolbar()
        FPSThread.Start()
    End Sub

    ''' <summary>
    ''' Draws a coloured frame for a 17-pixel tile at x,y: a dark outline on the tile's edge, a
    ''' bright one a pixel further out and, unless GraphicLevel is 2, a second dark one two pixels
    ''' out. Index 8 gives gray; any other value outside 0 to 7 gives silver and white. Paint and
    ''' export call this only when Aurora is not -1, so 9 ends up in that last case.
    ''' </summary>
    Private Sub DrawAurora(ByVal myGraphics As Graphics, ByVal color As Integer, ByVal x As Integer, ByVal y As Integer)
        '0 = Red, 1 = Blue, 2 = Cyan, 3 = Green, 4 = Gold, 5 = Purple, 6 = Orange, 7 = Lime Green
        Dim pPen As System.Drawing.Pen, sPen As System.Drawing.Pen

        If color = 0 Then
            pPen = System.Drawing.Pens.DarkRed
            sPen = System.Drawing.Pens.Red
        ElseIf color = 1 Then
            pPen = System.Drawing.Pens.DarkBlue
            sPen = System.Drawing.Pens.Blue
        ElseIf color = 2 Then
            pPen = System.Drawing.Pens.DarkCyan
            sPen = System.Drawing.Pens.Cyan
        ElseIf color = 3 Then
            pPen = System.Drawing.Pens.DarkGreen
            sPen = System.Drawing.Pens.Green
        ElseIf color = 4 Then
            pPen = System.Drawing.Pens.DarkGoldenrod
            sPen = System.Drawing.Pens.Goldenrod
        ElseIf color = 5 Then
            pPen = System.Drawing.Pens.DarkMagenta
            sPen = System.Drawing.Pens.Magenta
        ElseIf color = 6 Then
            pPen = System.Drawing.Pens.OrangeRed
            sPen = System.Drawing.Pens.DarkOrange
        ElseIf color = 7 Then
            pPen = System.Drawing.Pens.LimeGreen
            sPen = System.Drawing.Pens.Lime
        ElseIf color = 8 Then
            pPen = System.Drawing.Pens.DimGray
            sPen = System.Drawing.Pens.DarkGray
        Else
            pPen = System.Drawing.Pens.Silver
            sPen = System.Drawing.Pens.White
        End If

        myGraphics.DrawRectangle(pPen, x, y, 16, 16)
        myGraphics.DrawRectangle(sPen, x - 1, y - 1, 18, 18)

        If MDIMainWindow.GraphicLevel <> 2 Then
            myGraphics.DrawRectangle(pPen, x - 2, y - 2, 20, 20)
        End If
    End Sub

    ''' <summary>
    ''' Draws the cursor as two nested square outlines, one and two pixels outside a 17-pixel cell,
    ''' each side broken by a gap from +7 to +9 around its midpoint. The inner outline uses scolor
    ''' and the outer one pcolor. With no scolor, or at GraphicLevel 2, the inner outline also uses
    ''' pcolor, and at GraphicLevel 2 the outer outline is left out.
    ''' </summary>
    Private Sub DrawSpecialRectangle(ByVal myGraphics As Graphics, ByVal pcolor As System.Drawing.Pen, ByVal x As Integer, ByVal y As Integer, Optional ByVal scolor As System.Drawing.Pen = Nothing)
        If scolor Is Nothing Or MDIMainWindow.GraphicLevel = 2 Then scolor = pcolor

        'inner
        myGraphics.DrawLine(scolor, x - 1, y - 1, x + 6, y - 1)
        myGraphics.DrawLine(scolor, x + 10, y - 1, x + 17, y - 1)
        myGraphics.DrawLine(scolor, x - 1, y + 17, x + 6, y + 17)
        myGraphics.DrawLine(scolor, x + 10, y + 17, x + 17, y + 17)

        myGraphics.DrawLine(scolor, x - 1, y - 1, x - 1, y + 6)
        myGraphics.DrawLine(scolor, x - 1, y + 10, x - 1, y + 17)
        myGraphics.DrawLine(scolor, x + 17, y - 1, x + 17, y + 6)
        myGraphics.DrawLine(scolor, x + 17, y + 10, x + 17, y + 17)

        'outer
        If MDIMainWindow.GraphicLevel <> 2 Then
            myGraphics.DrawLine(pcolor, x - 2, y - 2, x + 6, y - 2)
            myGraphics.DrawLine(pcolor, x + 10, y - 2, x + 17, y - 2)
            myGraphics.DrawLine(pcolor, x - 2, y + 18, x + 6, y + 18)
            myGraphics.DrawLine(pcolor, x + 10, y + 18, x + 18, y + 18)

            myGraphics.DrawLine(pcolor, x - 2, y - 2, x - 2, y + 6)
            myGraphics.DrawLine(pcolor, x - 2, y + 10, x - 2, y + 17)
            myGraphics.DrawLine(pcolor, x + 18, y - 2, x + 18, y + 6)
            myGraphics.DrawLine(pcolor, x + 18, y + 10, x + 18, y + 18)
        End If
    End Sub

    ''' <summary>
    ''' For direction iR, or for all eight directions when iR is 0, sets the side of the
    ''' neighbouring cell that faces x,y to iZ, which defaults to 0. It uses the same codes as
    ''' CheckAround; for example, iR 2 looks at x, y - 22 and writes that cell's S. Empty neighbours
    ''' are skipped, and only MapList(cLevel) is touched.
    ''' </summary>
    Private Sub ClearAround(ByVal x As Integer, ByVal y As Integer, Optional ByVal iR As Integer = 0, Optional ByVal iZ As Integer = 0)
        Dim temp As New ImageBuffer

        If iR = 0 Or iR = 8 Then 'NE check
            ' The cell up and to the right meets x,y with its lower-left corner, so its SW is the
            ' value written.
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.SouthWest(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 7 Then 'NW check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.SouthEast(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 6 Then 'SW check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.NorthEast(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 5 Then 'SE check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.NorthWest(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 4 Then 'E check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.West(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 3 Then 'W check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.East(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 2 Then 'N check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.South(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If

        If iR = 0 Or iR = 1 Then 'S check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)
                temp.North(iZ)
                MapList(cLevel)(pos) = temp
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the current level in two passes under the zoom transform: first lines, labels and
    ''' tiles with their colour frames in list order, then every wall mark, so walls lie on top of
    ''' all tiles; the cursor comes last. pPen and cur carry facts about the cursor's cell from the
    ''' first pass to the cursor colours.
    ''' </summary>
    Private Sub pnlDisplay_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlDisplay.Paint
        'sets up the image layout of the tileset
        Dim cur As Boolean = False
        Dim pPen As System.Drawing.Pen = Nothing
        Dim pBrush As System.Drawing.Brush = Nothing

        Dim g As Graphics = e.Graphics

        ' GraphicLevel 2, 1 and 0 choose settings from highest quality to fastest; any other value
        ' leaves the Graphics defaults unchanged.
        If MDIMainWindow.GraphicLevel = 2 Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        ElseIf MDIMainWindow.GraphicLevel = 1 Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
            g.SmoothingMode = Drawing2D.SmoothingMode.Default
            g.CompositingQuality = Drawing2D.CompositingQuality.Default
            g.InterpolationMode = Drawing2D.InterpolationMode.Default
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.Default
        ElseIf MDIMainWindow.GraphicLevel = 0 Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
            g.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
            g.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
            g.InterpolationMode = Drawing2D.InterpolationMode.Low
            g.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
        End If

        ' Applies to everything drawn after it, including the ScrollX and ScrollY offsets, which
        ' are in map units.
        g.ScaleTransform(ScaleZoom, ScaleZoom)

        'Reset the color on each paint
        For Each i As ImageBuffer In MapList(cLevel)
            ' The order of tests matters: line and label items carry IImage -1, so they must be
            ' handled before the tile branch indexes Images.
            If i.LLine <> 0 Then
                'line layer
                ' pPen holds the cursor's inner ring, so it gets its colour back once the line is drawn.
                Dim ringPen As System.Drawing.Pen = pPen

                If i.Aurora = 0 Then
                    pPen = System.Drawing.Pens.Red
                ElseIf i.Aurora = 1 Then
                    pPen = System.Drawing.Pens.Blue
                ElseIf i.Aurora = 2 Then
                    pPen = System.Drawing.Pens.Cyan
                ElseIf i.Aurora = 3 Then
                    pPen = System.Drawing.Pens.Green
                ElseIf i.Aurora = 4 Then
                    pPen = System.Drawing.Pens.Goldenrod
                ElseIf i.Aurora = 5 Then
                    pPen = System.Drawing.Pens.Magenta
                ElseIf i.Aurora = 6 Then
                    pPen = System.Drawing.Pens.DarkOrange
                ElseIf i.Aurora = 7 Then
                    pPen = System.Drawing.Pens.Lime
                ElseIf i.Aurora = 8 Then
                    pPen = System.Drawing.Pens.DarkGray
                Else
                    pPen = System.Drawing.Pens.White
                End If

                ' All ten shapes pass through or start at the cell centre, +8,+8 in a 17-pixel
                ' cell. The full lines reach -3 and +19, which is exactly where the neighbouring
                ' cell 22 units away starts its own line (22 - 3 = 19), so lines in adjacent cells
                ' join.
                If i.LLine = 1 Then
                    g.DrawLine(pPen, i.X + ScrollX - 3, i.Y + ScrollY + 8, i.X + ScrollX + 19, i.Y + ScrollY + 8)
                ElseIf i.LLine = 2 Then
                    g.DrawLine(pPen, i.X + ScrollX + 8, i.Y + ScrollY - 3, i.X + ScrollX + 8, i.Y + ScrollY + 19)
                ElseIf i.LLine = 3 Then
                    g.DrawLine(pPen, i.X + ScrollX - 3, i.Y + ScrollY + 8, i.X + ScrollX + 8, i.Y + ScrollY + 8)
                ElseIf i.LLine = 4 Then
                    g.DrawLine(pPen, i.X + ScrollX + 8, i.Y + ScrollY + 8, i.X + ScrollX + 19, i.Y + ScrollY + 8)
                ElseIf i.LLine = 5 Then
                    g.DrawLine(pPen, i.X + ScrollX + 8, i.Y + ScrollY - 3, i.X + ScrollX + 8, i.Y + ScrollY + 8)
                ElseIf i.LLine = 6 Then
                    g.DrawLine(pPen, i.X + ScrollX + 8, i.Y + ScrollY + 8, i.X + ScrollX + 8, i.Y + ScrollY + 19)
                ElseIf i.LLine = 7 Then
                    g.DrawLine(pPen, i.X + ScrollX - 3, i.Y + ScrollY + 8, i.X + ScrollX + 8, i.Y + ScrollY - 3)
                ElseIf i.LLine = 8 Then
                    g.DrawLine(pPen, i.X + ScrollX + 19, i.Y + ScrollY + 8, i.X + ScrollX + 8, i.Y + ScrollY - 3)
                ElseIf i.LLine = 9 Then
                    g.DrawLine(pPen, i.X + ScrollX + 8, i.Y + ScrollY + 19, i.X + ScrollX + 19, i.Y + ScrollY + 8)
                ElseIf i.LLine = 10 Then
                    g.DrawLine(pPen, i.X + ScrollX - 3, i.Y + ScrollY + 8, i.X + ScrollX + 8, i.Y + ScrollY + 19)
                End If
                pPen = ringPen
            ElseIf i.Message <> Nothing Then
                'text

                If i.Aurora = 0 Then
                    pBrush = System.Drawing.Brushes.Red
                ElseIf i.Aurora = 1 Then
                    pBrush = System.Drawing.Brushes.Blue
                ElseIf i.Aurora = 2 Then
                    pBrush = System.Drawing.Brushes.Cyan
                ElseIf i.Aurora = 3 Then
                    pBrush = System.Drawing.Brushes.Green
                ElseIf i.Aurora = 4 Then
                    pBrush = System.Drawing.Brushes.Goldenrod
                ElseIf i.Aurora = 5 Then
                    pBrush = System.Drawing.Brushes.Magenta
                ElseIf i.Aurora = 6 Then
                    pBrush = System.Drawing.Brushes.DarkOrange
                ElseIf i.Aurora = 7 Then
                    pBrush = System.Drawing.Brushes.Lime
                ElseIf i.Aurora = 8 Then
                    pBrush = System.Drawing.Brushes.DarkGray
                Else
                    pBrush = System.Drawing.Brushes.White
                End If

                ' A new font is made for each label at that label's own size, and Using disposes
                ' it right after drawing.
                Using labelFont As New Font("Tahoma", i.FontSize, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                    g.DrawString(i.Message, labelFont, pBrush, New Point(i.X + ScrollX, i.Y + ScrollY))
                End Using

                ' Adding ScrollX to both sides cancels out, so this tests i.X = X. cur is set only
                ' by a label under the cursor, never by a tile or line.
                If i.X + ScrollX = X + ScrollX And i.Y + ScrollY = Y + ScrollY Then cur = True
            Else
                'tileset
                g.DrawImage(MDIMainWindow.Images(i.IImage), i.X + ScrollX, i.Y + ScrollY, 17, 17)

                If (i.Aurora <> -1) Then
                    DrawAurora(g, i.Aurora, i.X + ScrollX, i.Y + ScrollY)

                    ' For a coloured tile under the cursor, pPen takes the tile's bright colour
                    ' and later becomes the cursor's inner outline. If there is no such tile, pPen
                    ' stays Nothing and DrawSpecialRectangle uses the main cursor colour for both
                    ' outlines.
                    If i.X + ScrollX = X + ScrollX And i.Y + ScrollY = Y + ScrollY Then
                        If i.Aurora = 0 Then
                            pPen = System.Drawing.Pens.Red
                        ElseIf i.Aurora = 1 Then
                            pPen = System.Drawing.Pens.Blue
                        ElseIf i.Aurora = 2 Then
                            pPen = System.Drawing.Pens.Cyan
                        ElseIf i.Aurora = 3 Then
                            pPen = System.Drawing.Pens.Green
                        ElseIf i.Aurora = 4 Then
                            pPen = System.Drawing.Pens.Goldenrod
                        ElseIf i.Aurora = 5 Then
                            pPen = System.Drawing.Pens.Magenta
                        ElseIf i.Aurora = 6 Then
                            pPen = System.Drawing.Pens.DarkOrange
                        ElseIf i.Aurora = 7 Then
                            pPen = System.Drawing.Pens.Lime
                        ElseIf i.Aurora = 8 Then
                            pPen = System.Drawing.Pens.DarkGray
                        Else
                            pPen = System.Drawing.Pens.White
                        End If
                    End If
                End If
            End If
        Next

        For Each i As ImageBuffer In MapList(cLevel)
            ' Labels get no wall marks; tiles and line items do.
            If i.Message = Nothing Then
                ' Each side draws a 4-pixel white stub going outward from one pixel beyond the
                ' tile, for example W from x-1 to x-5 at mid-height; value 2 adds a red 3 by 9 bar
                ' across it.
                If i.W = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY + 8, i.X + ScrollX - 5, i.Y + ScrollY + 8)
                ElseIf i.W = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY + 8, i.X + ScrollX - 5, i.Y + ScrollY + 8)
                    g.FillRectangle(System.Drawing.Brushes.Red, i.X + ScrollX - 4, i.Y + ScrollY + 4, 3, 9)
                End If

                If i.E = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY + 8, i.X + ScrollX + 21, i.Y + ScrollY + 8)
                ElseIf i.E = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY + 8, i.X + ScrollX + 21, i.Y + ScrollY + 8)
                    g.FillRectangle(System.Drawing.Brushes.Red, i.X + ScrollX + 18, i.Y + ScrollY + 4, 3, 9)
                End If

                If i.N = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 8, i.Y + ScrollY - 1, i.X + ScrollX + 8, i.Y + ScrollY - 5)
                ElseIf i.N = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 8, i.Y + ScrollY - 1, i.X + ScrollX + 8, i.Y + ScrollY - 5)
                    g.FillRectangle(System.Drawing.Brushes.Red, i.X + ScrollX + 4, i.Y + ScrollY - 4, 9, 3)
                End If

                If i.S = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 8, i.Y + ScrollY + 17, i.X + ScrollX + 8, i.Y + ScrollY + 21)
                ElseIf i.S = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 8, i.Y + ScrollY + 17, i.X + ScrollX + 8, i.Y + ScrollY + 21)
                    g.FillRectangle(System.Drawing.Brushes.Red, i.X + ScrollX + 4, i.Y + ScrollY + 18, 9, 3)
                End If

                If i.SE = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY + 17, i.X + ScrollX + 21, i.Y + ScrollY + 21)
                ElseIf i.SE = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY + 17, i.X + ScrollX + 21, i.Y + ScrollY + 21)
                    ' The diagonal bar is drawn by moving the origin to the corner and rotating 45
                    ' degrees. ResetTransform also removes the zoom, so ScaleTransform puts
                    ' ScaleZoom back; without it every later mark would be drawn unzoomed.
                    g.TranslateTransform(i.X + ScrollX + 21, i.Y + ScrollY + 15)
                    g.RotateTransform(45)
                    g.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                    g.ResetTransform()
                    g.ScaleTransform(ScaleZoom, ScaleZoom)
                End If

                If i.NW = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY - 1, i.X + ScrollX - 5, i.Y + ScrollY - 5)
                ElseIf i.NW = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY - 1, i.X + ScrollX - 5, i.Y + ScrollY - 5)
                    g.TranslateTransform(i.X + ScrollX - 1, i.Y + ScrollY - 8)
                    g.RotateTransform(45)
                    g.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                    g.ResetTransform()
                    g.ScaleTransform(ScaleZoom, ScaleZoom)
                End If

                If i.SW = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY + 17, i.X + ScrollX - 5, i.Y + ScrollY + 21)
                ElseIf i.SW = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX - 1, i.Y + ScrollY + 17, i.X + ScrollX - 5, i.Y + ScrollY + 21)
                    g.TranslateTransform(i.X + ScrollX - 7, i.Y + ScrollY + 17)
                    g.RotateTransform(-45)
                    g.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                    g.ResetTransform()
                    g.ScaleTransform(ScaleZoom, ScaleZoom)
                End If

                If i.NE = 1 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY - 1, i.X + ScrollX + 21, i.Y + ScrollY - 5)
                ElseIf i.NE = 2 Then
                    g.DrawLine(System.Drawing.Pens.White, i.X + ScrollX + 17, i.Y + ScrollY - 1, i.X + ScrollX + 21, i.Y + ScrollY - 5)
                    g.TranslateTransform(i.X + ScrollX + 16, i.Y + ScrollY - 5)
                    g.RotateTransform(-45)
                    g.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                    g.ResetTransform()
                    g.ScaleTransform(ScaleZoom, ScaleZoom)
                End If
            End If
        Next

        ' Over a label the cursor is cyan in draw mode and blue otherwise; elsewhere it is yellow
        ' in draw mode and red otherwise. pPen, when set, colours the inner outline.
        If cur = True And DrawMode = True Then
            DrawSpecialRectangle(g, System.Drawing.Pens.Cyan, X + ScrollX, Y + ScrollY, pPen)
        ElseIf cur = True And DrawMode = False Then
            DrawSpecialRectangle(g, System.Drawing.Pens.Blue, X + ScrollX, Y + ScrollY, pPen)
        ElseIf DrawMode = True Then
            DrawSpecialRectangle(g, System.Drawing.Pens.Yellow, X + ScrollX, Y + ScrollY, pPen)
        Else
            DrawSpecialRectangle(g, System.Drawing.Pens.Red, X + ScrollX, Y + ScrollY, pPen)
        End If
    End Sub

    ''' <summary>
    ''' Returns the wall value on the side of the neighbour in direction iR that faces x,y, using
    ''' the same codes as ClearAround. It returns 0 when that cell is empty or iR is not 1 to 8.
    ''' SendKeyPress reads it so that a wall set from either cell counts in the cycle.
    ''' </summary>
    Private Function CheckAround(ByVal x As Integer, ByVal y As Integer, Optional ByVal iR As Integer = 0) As Integer
        If iR = 8 Then 'NE check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).SW
            End If
        ElseIf iR = 7 Then 'NW check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).SE
            End If
        ElseIf iR = 6 Then 'SW check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).NE
            End If
        ElseIf iR = 5 Then 'SE check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).NW
            End If
        ElseIf iR = 4 Then 'E check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x + 22 And xy.Y = y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).W
            End If
        ElseIf iR = 3 Then 'W check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x - 22 And xy.Y = y).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).E
            End If
        ElseIf iR = 2 Then 'N check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x And xy.Y = y - 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).S
            End If
        ElseIf iR = 1 Then 'S check
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = x And xy.Y = y + 22).FirstOrDefault()
            If tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                Return MapList(cLevel)(pos).N
            End If
        End If

        Return 0
    End Function

    Private Sub pnlDisplay_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlDisplay.MouseClick
        ' A left click moves the cursor to the clicked cell and a middle click toggles draw mode.
        ' The two side buttons act like Space and Delete on the cell at the cursor.
        If (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' Dividing by ScaleZoom undoes the zoom, and subtracting 11, half a cell, centres the
            ' rounding on the tile.
            Dim pointX As Integer = CInt(e.X / ScaleZoom - 11)
            Dim pointY As Integer = CInt(e.Y / ScaleZoom - 11)
            ' The expression reduces to (pointX - ScrollX) / 22, rounded on assignment to Integer.
            ' For example, at zoom 1, ScrollX 600 and a click at 700: (689 - 600) / 22 = 4.05, so
            ' cell 4 and X = 89.
            Dim ret As Integer = ((pointX - (((wWidth / 2) - 22) + (ScrollX - ((wWidth / 2) - 22))))) / 22

            ' The +1 puts clicks on the same grid the keyboard uses, so lookups by exact X and Y
            ' match items placed either way.
            X = (ret * 22) + 1
            ret = ((pointY - (((wHeight / 2) - 22) + (ScrollY - ((wHeight / 2) - 22))))) / 22

            Y = (ret * 22) + 1
        ElseIf e.Button = Windows.Forms.MouseButtons.Middle Then
            If DrawMode = False Then
                DrawMode = True
            Else
                DrawMode = False
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.XButton1 Then
            ' Same as Space: an empty cell gets a new tile, and an occupied cell has its image
            ' replaced, keeping the +100 of a raised item.
            Dim temp As New ImageBuffer
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            If tmp.X = 0 And tmp.Y = 0 Then
                MapList(cLevel).Add(New ImageBuffer(X, Y, MDIMainWindow.ToolDockForm.selectedIndex))
            ElseIf tmp.X <> 0 And tmp.Y <> 0 Then
                Dim pos = MapList(cLevel).IndexOf(tmp)
                temp = MapList(cLevel)(pos)

                If temp.D = False Then
                    temp.ImageChange(MDIMainWindow.ToolDockForm.selectedIndex)
                Else
                    temp.ImageChange(MDIMainWindow.ToolDockForm.selectedIndex + 100)
                End If

                MapList(cLevel)(pos) = temp
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.XButton2 Then
            Dim tmp = MapList(cLevel).Where(Function(xy) xy.X = X And xy.Y = Y).FirstOrDefault()
            ' Same as Delete: removes the item at the cursor and resets the facing walls of all
            ' eight neighbours.
            MapList(cLevel).Remove(tmp)
            ClearAround(X, Y)
        End If
    End Sub

    Private Sub pnlDisplay_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlDisplay.MouseMove
        ' In a right-button drag, the first move only records the anchor, so its change is 0. Each
        ' later move adds the pointer's change to the scroll offsets and then moves the anchor to
        ' the new position.
        If (e.Button = Windows.Forms.MouseButtons.Right) Then
            If DragX = 0 And DragY = 0 Then
                DragX = e.X
                DragY = e.Y
            End If

            ScrollX += (e.X - DragX)
            ScrollY += (e.Y - DragY)

            DragX = e.X
            DragY = e.Y
        ElseIf (e.Button = Windows.Forms.MouseButtons.Left) Then
            ' Same cell mapping as a left click, so dragging with the left button keeps the cursor
            ' under the pointer.
            Dim pointX As Integer = CInt(e.X / ScaleZoom - 11)
            Dim pointY As Integer = CInt(e.Y / ScaleZoom - 11)
            Dim ret As Integer = ((pointX - (((wWidth / 2) - 22) + (ScrollX - ((wWidth / 2) - 22))))) / 22

            X = (ret * 22) + 1
            ret = ((pointY - (((wHeight / 2) - 22) + (ScrollY - ((wHeight / 2) - 22))))) / 22

            Y = (ret * 22) + 1
        End If
    End Sub

    Private Sub pnlDisplay_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlDisplay.MouseUp
        ' Clears the anchor, so the next right-button drag starts fresh instead of jumping by the
        ' distance from where the last one ended.
        DragX = 0
        DragY = 0
    End Sub

    Private Sub pnlDisplay_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pnlDisplay.MouseWheel, Me.MouseWheel
        ' Wheel down steps forward through the toolbox and wheel up steps back, wrapping the same
        ' way as the period and comma keys.
        ' Marked handled so that Windows does not pass a turn over the panel on to the form as well.
        If TypeOf e Is HandledMouseEventArgs Then CType(e, HandledMouseEventArgs).Handled = True
        If e.Delta < 0 Then 'mouse wheel down
            'go down the toolbox and cycle through the images, from 1 to end
            If ToolDockInteger = (MDIMainWindow.ToolDockForm.imageAmount - 1) Then
                ToolDockInteger = -1
            End If
            MDIMainWindow.ToolDockForm.SSelect(ToolDockInteger + 1)
        ElseIf e.Delta > 0 Then 'mouse wheel up
            'go up the toolbox and cycle through the images from the end to 1
            If ToolDockInteger = 0 Then
                ToolDockInteger = MDIMainWindow.ToolDockForm.imageAmount
            End If
            MDIMainWindow.ToolDockForm.SSelect(ToolDockInteger - 1)
        End If
    End Sub

    Private Sub frmMain_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
        ' Shifts the view by half the size change to keep it centred, then records the new size.
        ' For example, a width change from 800 to 1000 gives ScrollX -= -100, so the content moves
        ' 100 units right, by half the growth.
        ScrollX -= ((wWidth - Me.Width) / 2)
        ScrollY -= ((wHeight - Me.Height) / 2)

        wHeight = Me.Height
        wWidth = Me.Width
    End Sub

    Private Sub frmMain_Move(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Move
        ' The same adjustment on Move; when only the position changes, the recorded size equals
        ' the current one and the shift is 0.
        ScrollX -= ((wWidth - Me.Width) / 2)
        ScrollY -= ((wHeight - Me.Height) / 2)

        wHeight = Me.Height
        wWidth = Me.Width
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Re-applies this form's state to the shared tool window on activation: its selection,
        ' level and zoom labels, and the CImages name passed to LoadImages. It then focuses the
        ' panel so that key presses reach pnlDisplay_KeyDown.
        If (SizeMode = True) Then
            pnlDisplay.Invalidate()
        End If

        MDIMainWindow.ToolDockForm.SSelect(ToolDockInteger)
        RefreshToolbar()
        MDIMainWindow.LoadImages(CImages)
        pnlDisplay.Focus()
    End Sub

    Public Sub RefreshToolbar()
        ' Shows cLevel - 19, so index 19 reads 0.
        MDIMainWindow.ToolDockForm.aLabel.Text = (cLevel - 19)
        ' Going through CStr gives the Single's short decimal form before widening. Widened
        ' directly, 1.1 becomes 1.10000002384186 and would show as 110.000002384186%; through the
        ' string it is 1.1 and shows 110%.
        MDIMainWindow.ToolDockForm.aSizeLabel.Text = CDbl(CStr(ScaleZoom)) * 100 & "%"
    End Sub

    Private Sub frmMain_HandleDestroyed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.HandleDestroyed
        MDIMainWindow.ToolDockForm.aLabel.Text = ""
        MDIMainWindow.ToolDockForm.aSizeLabel.Text = ""
    End Sub

    ''' <summary>
    ''' Exports one level (OneFloor, the current one) or every level into a single image named
    ''' FileDirectory &amp; FileName &amp; FileExtention. Each level is first rendered to that name
    ''' and renamed with its index appended. The pieces are then stacked under a 1 by 1 seed image
    ''' and the numbered files deleted. Returns True, or throws when a level fails to render or
    ''' save.
    ''' </summary>
    Public Function RenderBitmapAmount(ByVal FileName As String, ByVal FileExtention As String, ByVal FileDirectory As String, ByVal OneFloor As Boolean) As Boolean
        'gets the maplist for the extract loop
        Dim i As Integer = 0
        ' One flag per pass index, 0 to 39, recording which levels produced a file. Index 39 has
        ' no level list, so its render returns False and the flag stays False.
        Dim mapContents(39) As Boolean
        Dim imgMain As Image, bmpMain As Bitmap

        Do
            ' In one-floor mode the single pass renders cLevel and the loop exits after it.
            If OneFloor = True Then i = cLevel

            If RenderBitmap(FileDirectory & FileName & FileExtention, FileExtention, i) = True Then

                ' Each level is rendered to the base name and then renamed to the base name plus
                ' index plus extension; for example, map.png for index 19 becomes map19.png.
                ' Rename will not replace an existing file, so a leftover numbered file is deleted
                ' first.
                If System.IO.File.Exists(FileDirectory & FileName & i & FileExtention) = True Then System.IO.File.Delete(FileDirectory & FileName & i & FileExtention)
                Rename(FileDirectory & FileName & FileExtention, (FileDirectory & FileName & i & FileExtention))

                mapContents(i) = True
            Else
                mapContents(i) = False
            End If

            If OneFloor = True Then Exit Do
            i += 1
        Loop Until i >= 40

        ' A 1 by 1 image saved under the base name seeds the stack; the first level is appended
        ' below it, so that pixel row stays at the top of the result. FromHbitmap copies the GDI
        ' bitmap, so DeleteObject can free the handle straight away.
        bmpMain = New Bitmap(1, 1) 'Creates the Image array itself.
        Dim hMain As IntPtr = bmpMain.GetHbitmap()
        imgMain = Image.FromHbitmap(hMain)
        DeleteObject(hMain)
        If FileExtention = ".png" Then
            imgMain.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Png)
        ElseIf FileExtention = ".jpg" Then
            imgMain.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Jpeg)
        ElseIf FileExtention = ".gif" Then
            imgMain.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Gif)
        ElseIf FileExtention = ".bmp" Then
            imgMain.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Bmp)
        ElseIf FileExtention = ".tif" Then
            imgMain.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Tiff)
        End If
        imgMain.Dispose()
        imgMain = Nothing
        bmpMain.Dispose()

        '.Jpeg, .Png, .Gif, .Bmp, .Tiff

        i = 39
        ' Walks from index 39 down to 0, appending each rendered level below the image built so
        ' far, so higher indices end up above lower ones.
        Do
            If mapContents(i) = True Then
                'open both images
                'determine the final size
                'combine the images together


                Dim bmp1 As Bitmap = New Bitmap(FileDirectory & FileName & FileExtention)

                Dim bmp2 As Bitmap = New Bitmap(FileDirectory & FileName & i & FileExtention)

                Dim bmp3 As Bitmap
                If OneFloor = False Then
                    ' With all floors, a 22-pixel band is left between pieces for the level title;
                    ' a 1-pixel seed and a 300-pixel level give 1 + 300 + 22 = 323 pixels.
                    bmp3 = New Bitmap(Math.Max(bmp1.Width, bmp2.Width), bmp1.Height + bmp2.Height + 22)
                Else
                    bmp3 = New Bitmap(Math.Max(bmp1.Width, bmp2.Width), bmp1.Height + bmp2.Height)
                End If


                Dim g As Graphics = Graphics.FromImage(bmp3)
                ' Black fills whatever a narrower piece leaves uncovered, matching the black
                ' background of each level.
                g.Clear(Color.Black)
                g.DrawImage(bmp1, New Point(0, 0))

                If OneFloor = False Then
                    g.DrawImage(bmp2, New Point(0, bmp1.Height + 22))

                    ' Titles come from the index: 19 reads Main, higher indices read Level
                    ' followed by the index minus 18 (so 20 reads Level 2), and lower indices read
                    ' ULevel followed by 19 minus the index (so 18 reads ULevel 1).
                    Select Case (i - 19)
                        Case Is = 0
                            g.DrawString("Main", New Font("Tahoma", 10, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte)), Brushes.Gold, New Point(0, (bmp1.Height + 10)))
                        Case Is > 0
                            g.DrawString("Level " & ((i - 18)).ToString, New Font("Tahoma", 10, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte)), Brushes.Gold, New Point(0, (bmp1.Height + 10)))
                        Case Else
                            g.DrawString("ULevel " & ((0 - i) + 19).ToString, New Font("Tahoma", 10, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte)), Brushes.Gold, New Point(0, (bmp1.Height + 10)))
                    End Select
                Else
                    g.DrawImage(bmp2, New Point(0, bmp1.Height))
                End If

                ' Both sources are disposed before saving, because a Bitmap opened from a file
                ' keeps that file open, and the result is saved over the same base-name file that
                ' bmp1 was loaded from.
                bmp1.Dispose()
                bmp2.Dispose()
                bmp1 = Nothing
                bmp2 = Nothing

                ' The numbered piece is no longer needed once it has been merged.
                System.IO.File.Delete(FileDirectory & FileName & i & FileExtention)

                ' Uses the same format choice as RenderBitmap, so the merged file matches its
                ' pieces.
                If FileExtention = ".png" Then
                    bmp3.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Png)
                ElseIf FileExtention = ".jpg" Then
                    bmp3.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Jpeg)
                ElseIf FileExtention = ".gif" Then
                    bmp3.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Gif)
                ElseIf FileExtention = ".bmp" Then
                    bmp3.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Bmp)
                ElseIf FileExtention = ".tif" Then
                    bmp3.Save(FileDirectory & FileName & FileExtention, System.Drawing.Imaging.ImageFormat.Tiff)
                End If

                bmp3.Dispose()
                g.Dispose()
                bmp3 = Nothing
                g = Nothing
            End If
            i -= 1
        Loop Until i < 0
        Return True
    End Function

    ''' <summary>
    ''' Renders one level to FileName on black, sized to its items plus a margin. Returns False for
    ''' an empty level or a level index past the last; any other failure goes on to the caller.
    ''' </summary>
    Public Function RenderBitmap(ByVal FileName As String, ByVal FileExtention As String, ByVal level As Integer) As Boolean
        Try
            Dim Smallest_X As Integer = 0
            Dim Smallest_Y As Integer = 0
            Dim Largest_X As Integer = 0
            Dim Largest_Y As Integer = 0
            Dim pBrush As System.Drawing.Brush = Nothing
            Dim pPen As System.Drawing.Pen = Nothing

            If MapList(level).Count = 0 Then Return False

            'reposition the images
            For Each item As ImageBuffer In MapList(level)
                ' Finds the bounds of the level's items, with 0 standing for a value not yet set,
                ' which no item coordinate takes. A label's right edge is estimated from a Label
                ' control's PreferredWidth for its text in 8.25-point Tahoma, minus 22, so that
                ' the +27 margin added later covers the text.
                If item.Message <> Nothing Then
                    If Smallest_X = 0 Or item.X < Smallest_X Then Smallest_X = item.X
                    If Smallest_Y = 0 Or item.Y < Smallest_Y Then Smallest_Y = item.Y
                    Dim textLabel As New Label
                    textLabel.Font = New Font("Tahoma", 8.25, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                    textLabel.Text = item.Message
                    If Largest_X = 0 Or item.X + textLabel.PreferredWidth - 22 > Largest_X Then
                        Largest_X = item.X + textLabel.PreferredWidth - 22
                        textLabel = Nothing
                    End If
                    If Largest_Y = 0 Or item.Y > Largest_Y Then Largest_Y = item.Y
                Else
                    If Smallest_X = 0 Or item.X < Smallest_X Then Smallest_X = item.X
                    If Smallest_Y = 0 Or item.Y < Smallest_Y Then Smallest_Y = item.Y
                    If Largest_X = 0 Or item.X > Largest_X Then Largest_X = item.X
                    If Largest_Y = 0 Or item.Y > Largest_Y Then Largest_Y = item.Y
                End If
            Next

            ' Adds a 10-unit margin on the left and top and turns the maxima into a size that
            ' reaches 27 beyond the last item's left edge. For example, items at X 1 and 45 give
            ' Smallest_X -9 and a width of 45 + 9 + 27 = 81, with the first tile drawn at 10 and
            ' the last at 54.
            Smallest_X = Smallest_X - 10
            Smallest_Y = Smallest_Y - 10
            Largest_X = Largest_X - (Smallest_X - 27)
            Largest_Y = Largest_Y - (Smallest_Y - 27)

            ' The size is scaled because the canvas draws under the same zoom; at zoom 1.5 a width
            ' of 81 gives 121.5, stored as 122 by round-half-to-even.
            Largest_X = CInt(Largest_X * ScaleZoom)
            Largest_Y = CInt(Largest_Y * ScaleZoom)

            'create the blank image
            Dim bmp2 As New Bitmap(Largest_X, Largest_Y)
            ' The blank bitmap goes through a GDI handle and back, as with the seed image in
            ' RenderBitmapAmount, and the handle is freed at once.
            Dim hBlank As IntPtr = bmp2.GetHbitmap
            Dim canvasImage As Image = Image.FromHbitmap(hBlank)
            DeleteObject(hBlank)
            Dim Canvas As Graphics = Graphics.FromImage(canvasImage)

            'sets up the image layout of the tileset
            Canvas.ScaleTransform(ScaleZoom, ScaleZoom)

            ' Export quality follows ExportGraphicLevel, which is separate from the on-screen
            ' GraphicLevel; any other value leaves the defaults.
            If MDIMainWindow.ExportGraphicLevel = 2 Then
                Canvas.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                Canvas.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                Canvas.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                Canvas.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                Canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
            ElseIf MDIMainWindow.ExportGraphicLevel = 1 Then
                Canvas.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
                Canvas.SmoothingMode = Drawing2D.SmoothingMode.Default
                Canvas.CompositingQuality = Drawing2D.CompositingQuality.Default
                Canvas.InterpolationMode = Drawing2D.InterpolationMode.Default
                Canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.Default
            ElseIf MDIMainWindow.ExportGraphicLevel = 0 Then
                Canvas.TextRenderingHint = Drawing.Text.TextRenderingHint.SingleBitPerPixel
                Canvas.SmoothingMode = Drawing2D.SmoothingMode.HighSpeed
                Canvas.CompositingQuality = Drawing2D.CompositingQuality.HighSpeed
                Canvas.InterpolationMode = Drawing2D.InterpolationMode.Low
                Canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.None
            End If

            ' Clear ignores the zoom transform and fills the whole canvas.
            Canvas.Clear(Color.Black)

            ' The same two passes as pnlDisplay_Paint, with -Smallest_X and -Smallest_Y in place
            ' of the scroll offsets and no cursor.
            For Each i As ImageBuffer In MapList(level)
                If i.LLine <> 0 Then
                    'line layer

                    If i.Aurora = 0 Then
                        pPen = System.Drawing.Pens.Red
                    ElseIf i.Aurora = 1 Then
                        pPen = System.Drawing.Pens.Blue
                    ElseIf i.Aurora = 2 Then
                        pPen = System.Drawing.Pens.Cyan
                    ElseIf i.Aurora = 3 Then
                        pPen = System.Drawing.Pens.Green
                    ElseIf i.Aurora = 4 Then
                        pPen = System.Drawing.Pens.Goldenrod
                    ElseIf i.Aurora = 5 Then
                        pPen = System.Drawing.Pens.Magenta
                    ElseIf i.Aurora = 6 Then
                        pPen = System.Drawing.Pens.DarkOrange
                    ElseIf i.Aurora = 7 Then
                        pPen = System.Drawing.Pens.Lime
                    ElseIf i.Aurora = 8 Then
                        pPen = System.Drawing.Pens.DarkGray
                    Else
                        pPen = System.Drawing.Pens.White
                    End If

                    If i.LLine = 1 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X - 3, i.Y - Smallest_Y + 8, i.X - Smallest_X + 19, i.Y - Smallest_Y + 8)
                    ElseIf i.LLine = 2 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 8, i.Y - Smallest_Y - 3, i.X - Smallest_X + 8, i.Y - Smallest_Y + 19)
                    ElseIf i.LLine = 3 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X - 3, i.Y - Smallest_Y + 8, i.X - Smallest_X + 8, i.Y - Smallest_Y + 8)
                    ElseIf i.LLine = 4 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 8, i.Y - Smallest_Y + 8, i.X - Smallest_X + 19, i.Y - Smallest_Y + 8)
                    ElseIf i.LLine = 5 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 8, i.Y - Smallest_Y - 3, i.X - Smallest_X + 8, i.Y - Smallest_Y + 8)
                    ElseIf i.LLine = 6 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 8, i.Y - Smallest_Y + 8, i.X - Smallest_X + 8, i.Y - Smallest_Y + 19)
                    ElseIf i.LLine = 7 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X - 3, i.Y - Smallest_Y + 8, i.X - Smallest_X + 8, i.Y - Smallest_Y - 3)
                    ElseIf i.LLine = 8 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 19, i.Y - Smallest_Y + 8, i.X - Smallest_X + 8, i.Y - Smallest_Y - 3)
                    ElseIf i.LLine = 9 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X + 8, i.Y - Smallest_Y + 19, i.X - Smallest_X + 19, i.Y - Smallest_Y + 8)
                    ElseIf i.LLine = 10 Then
                        Canvas.DrawLine(pPen, i.X - Smallest_X - 3, i.Y - Smallest_Y + 8, i.X - Smallest_X + 8, i.Y - Smallest_Y + 19)
                    End If
                ElseIf i.Message <> Nothing Then
                    'text

                    If i.Aurora = 0 Then
                        pBrush = System.Drawing.Brushes.Red
                    ElseIf i.Aurora = 1 Then
                        pBrush = System.Drawing.Brushes.Blue
                    ElseIf i.Aurora = 2 Then
                        pBrush = System.Drawing.Brushes.Cyan
                    ElseIf i.Aurora = 3 Then
                        pBrush = System.Drawing.Brushes.Green
                    ElseIf i.Aurora = 4 Then
                        pBrush = System.Drawing.Brushes.Goldenrod
                    ElseIf i.Aurora = 5 Then
                        pBrush = System.Drawing.Brushes.Magenta
                    ElseIf i.Aurora = 6 Then
                        pBrush = System.Drawing.Brushes.DarkOrange
                    ElseIf i.Aurora = 7 Then
                        pBrush = System.Drawing.Brushes.Lime
                    ElseIf i.Aurora = 8 Then
                        pBrush = System.Drawing.Brushes.DarkGray
                    Else
                        pBrush = System.Drawing.Brushes.White
                    End If

                    Using labelFont As New Font("Tahoma", i.FontSize, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                        Canvas.DrawString(i.Message, labelFont, pBrush, New Point(i.X - Smallest_X, i.Y - Smallest_Y))
                    End Using
                Else
                    ' As on screen, each tile is 17 by 17 in a 22-unit cell, and line and label
                    ' items are caught by the earlier tests so their IImage of -1 never reaches
                    ' Images.
                    Canvas.DrawImage(MDIMainWindow.Images(i.IImage), i.X - Smallest_X, i.Y - Smallest_Y, 17, 17)

                    If (i.Aurora <> -1) Then
                        DrawAurora(Canvas, i.Aurora, i.X - Smallest_X, i.Y - Smallest_Y)
                    End If
                End If
            Next

            ' Walls are drawn after every tile so they lie on top, as in pnlDisplay_Paint.
            For Each i As ImageBuffer In MapList(level)
                If i.Message = Nothing Then
                    If i.W = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y + 8, i.X - Smallest_X - 5, i.Y - Smallest_Y + 8)
                    ElseIf i.W = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y + 8, i.X - Smallest_X - 5, i.Y - Smallest_Y + 8)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, i.X - Smallest_X - 4, i.Y - Smallest_Y + 4, 3, 9)
                    End If

                    If i.E = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y + 8, i.X - Smallest_X + 21, i.Y - Smallest_Y + 8)
                    ElseIf i.E = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y + 8, i.X - Smallest_X + 21, i.Y - Smallest_Y + 8)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, i.X - Smallest_X + 18, i.Y - Smallest_Y + 4, 3, 9)
                    End If

                    If i.N = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 8, i.Y - Smallest_Y - 1, i.X - Smallest_X + 8, i.Y - Smallest_Y - 5)
                    ElseIf i.N = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 8, i.Y - Smallest_Y - 1, i.X - Smallest_X + 8, i.Y - Smallest_Y - 5)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, i.X - Smallest_X + 4, i.Y - Smallest_Y - 4, 9, 3)
                    End If

                    If i.S = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 8, i.Y - Smallest_Y + 17, i.X - Smallest_X + 8, i.Y - Smallest_Y + 21)
                    ElseIf i.S = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 8, i.Y - Smallest_Y + 17, i.X - Smallest_X + 8, i.Y - Smallest_Y + 21)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, i.X - Smallest_X + 4, i.Y - Smallest_Y + 18, 9, 3)
                    End If

                    If i.SE = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y + 17, i.X - Smallest_X + 21, i.Y - Smallest_Y + 21)
                    ElseIf i.SE = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y + 17, i.X - Smallest_X + 21, i.Y - Smallest_Y + 21)
                        Canvas.TranslateTransform(i.X - Smallest_X + 21, i.Y - Smallest_Y + 15)
                        Canvas.RotateTransform(45)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                        ' As in pnlDisplay_Paint, the zoom is re-applied after ResetTransform so
                        ' that later marks stay scaled.
                        Canvas.ResetTransform()
                        Canvas.ScaleTransform(ScaleZoom, ScaleZoom)
                    End If

                    If i.NW = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y - 1, i.X - Smallest_X - 5, i.Y - Smallest_Y - 5)
                    ElseIf i.NW = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y - 1, i.X - Smallest_X - 5, i.Y - Smallest_Y - 5)
                        Canvas.TranslateTransform(i.X - Smallest_X - 1, i.Y - Smallest_Y - 8)
                        Canvas.RotateTransform(45)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                        Canvas.ResetTransform()
                        Canvas.ScaleTransform(ScaleZoom, ScaleZoom)
                    End If

                    If i.SW = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y + 17, i.X - Smallest_X - 5, i.Y - Smallest_Y + 21)
                    ElseIf i.SW = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X - 1, i.Y - Smallest_Y + 17, i.X - Smallest_X - 5, i.Y - Smallest_Y + 21)
                        Canvas.TranslateTransform(i.X - Smallest_X - 7, i.Y - Smallest_Y + 17)
                        Canvas.RotateTransform(-45)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                        Canvas.ResetTransform()
                        Canvas.ScaleTransform(ScaleZoom, ScaleZoom)
                    End If

                    If i.NE = 1 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y - 1, i.X - Smallest_X + 21, i.Y - Smallest_Y - 5)
                    ElseIf i.NE = 2 Then
                        Canvas.DrawLine(System.Drawing.Pens.White, i.X - Smallest_X + 17, i.Y - Smallest_Y - 1, i.X - Smallest_X + 21, i.Y - Smallest_Y - 5)
                        Canvas.TranslateTransform(i.X - Smallest_X + 16, i.Y - Smallest_Y - 5)
                        Canvas.RotateTransform(-45)
                        Canvas.FillRectangle(System.Drawing.Brushes.Red, 0, 0, 3, 9)
                        Canvas.ResetTransform()
                        Canvas.ScaleTransform(ScaleZoom, ScaleZoom)
                    End If
                End If
            Next

            ' Only these five extensions produce a file; any other extension leaves nothing saved
            ' under FileName.
            If FileExtention = ".png" Then
                canvasImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Png)
            ElseIf FileExtention = ".jpg" Then
                canvasImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Jpeg)
            ElseIf FileExtention = ".gif" Then
                canvasImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Gif)
            ElseIf FileExtention = ".bmp" Then
                canvasImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Bmp)
            ElseIf FileExtention = ".tif" Then
                canvasImage.Save(FileName, System.Drawing.Imaging.ImageFormat.Tiff)
            End If

            Canvas.Dispose()
            bmp2.Dispose()
            canvasImage.Dispose()
            canvasImage = Nothing
            Canvas = Nothing
            bmp2 = Nothing

            Return True
        Catch ex As IndexOutOfRangeException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' With an empty body, the form's background is never erased or painted here.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)

    End Sub

    ''' <summary>
    ''' A Panel that draws everything in its Paint handler without a separate background erase,
    ''' paints through an off-screen buffer and repaints fully on resize, so frequent invalidation
    ''' redraws without flicker.
    ''' </summary>
    Public Class BufferedPanel
        Inherits Panel

        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.DoubleBuffer, True)
        End Sub
    End Class

End Class
