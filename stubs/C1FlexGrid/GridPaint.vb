' Stand-in for the C1FlexGrid control (written from the program's calls): drawing.
Imports GRow = C1.Win.C1FlexGrid.Row

Partial Public Class C1FlexGrid
    Private mBuffer As Bitmap

    ''' <summary>Where the parts of a cell go: tree glyph, image, text and cell button.</summary>
    Friend Structure CellParts
        Public Glyph, Image, Text, Button As Rectangle
    End Structure

    Friend Function CellLayout(ByVal r As Integer, ByVal c As Integer, ByVal rect As Rectangle, ByVal st As CellStyle) As CellParts
        Dim p As New CellParts
        Dim m As Printing.Margins = st.Margins
        Dim content As New Rectangle(rect.X + m.Left, rect.Y + m.Top, rect.Width - m.Left - m.Right, rect.Height - m.Top - m.Bottom)
        If HasButton(r, c) Then
            p.Button = New Rectangle(rect.Right - ButtonWidth - 1, rect.Y + 1, ButtonWidth, Math.Max(1, rect.Height - 3))
            content.Width = Math.Min(content.Width, p.Button.Left - content.Left)
        End If
        Dim x As Integer = content.Left
        Dim rw As GRow = RowList(r)
        If c = mTree.Column AndAlso rw.mIsNode Then
            x += rw.mLevel * Indent
            p.Glyph = New Rectangle(x + (Indent - 9) \ 2, rect.Y + (rect.Height - 9) \ 2, 9, 9)
            x += Indent
        End If
        Dim img As Image = CellImage(rw, c)
        If img IsNot Nothing Then
            Dim sz As Size = ImageSize(img, rect.Height - 2)
            p.Image = New Rectangle(x, rect.Y + (rect.Height - sz.Height) \ 2, sz.Width, sz.Height)
            x += sz.Width + st.ImageSpacing
        End If
        p.Text = New Rectangle(x, content.Top, Math.Max(0, content.Right - x), content.Height)
        Return p
    End Function

    ''' <summary>The editor list of a cell: the row's, else the column's.</summary>
    Friend Function ComboListFor(ByVal r As Integer, ByVal c As Integer) As String
        Dim s As String = RowList(r).ComboList
        If s = "" Then s = mCols(c).ComboList
        Return s
    End Function

    Friend Function CanEdit(ByVal r As Integer, ByVal c As Integer) As Boolean
        Return AllowEditing AndAlso r >= mRows.Fixed AndAlso c >= mCols.Fixed AndAlso r < RowList.Count AndAlso c < mCols.Count AndAlso mCols(c).AllowEditing
    End Function

    ''' <summary>The current cell shows a button when its list is "..." (cell button) or, if it is
    ''' editable, a drop-down list.</summary>
    Friend Function HasButton(ByVal r As Integer, ByVal c As Integer) As Boolean
        ' In this stub, Always acts like WithFocus: the button only ever shows on the cursor cell,
        ' and focus is not checked. In C1FlexGrid, Always shows buttons on every cell that has a
        ' list.
        If mShowButtons = ShowButtonsEnum.Never OrElse mCur Is Nothing OrElse r <> mCur.mIndex OrElse c <> mCol Then Return False
        If r < mRows.Fixed OrElse c < mCols.Fixed Then Return False
        Dim list As String = ComboListFor(r, c)
        If list = "" Then Return False
        Return list = "..." OrElse (CanEdit(r, c) AndAlso mEditor Is Nothing)
    End Function

    Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        ' Everything is drawn in OnPaint.
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If mRedraw OrElse mBuffer Is Nothing Then
            EnsureLayout()
            Dim w As Integer = Math.Max(1, ClientSize.Width)
            Dim h As Integer = Math.Max(1, ClientSize.Height)
            If mBuffer Is Nothing OrElse mBuffer.Width <> w OrElse mBuffer.Height <> h Then
                If mBuffer IsNot Nothing Then mBuffer.Dispose()
                mBuffer = New Bitmap(w, h)
            End If
            Using g As Graphics = Graphics.FromImage(mBuffer)
                Render(g)
            End Using
        End If
        e.Graphics.DrawImageUnscaled(mBuffer, 0, 0)
        MyBase.OnPaint(e)
    End Sub

    Private Sub Render(ByVal g As Graphics)
        g.Clear(BackColor)
        Dim empty As CellStyle = BaseStyle()
        empty.MergeFrom(mStyles.EmptyArea)
        Using b As New SolidBrush(empty.BackColor)
            g.FillRectangle(b, mView)
        End Using

        ' Rows shown (index, top) and columns shown, split into fixed and scrollable.
        Dim fixedRows As New List(Of KeyValuePair(Of Integer, Integer))
        Dim scrollRows As New List(Of KeyValuePair(Of Integer, Integer))
        Dim y As Integer = mView.Top
        For i As Integer = 0 To Math.Min(mRows.Fixed, RowList.Count) - 1
            fixedRows.Add(New KeyValuePair(Of Integer, Integer)(i, y))
            y += RowList(i).Height
        Next
        y = mView.Top + mFixedH
        For p As Integer = mTop To mVis.Count - 1
            If y >= mView.Bottom Then Exit For
            scrollRows.Add(New KeyValuePair(Of Integer, Integer)(mVis(p), y))
            y += RowList(mVis(p)).Height
        Next
        Dim fixedCols As New List(Of Integer)
        Dim scrollCols As New List(Of Integer)
        For c As Integer = 0 To mCols.Count - 1
            If mColW(c) <= 0 Then Continue For
            If c < mCols.Fixed Then
                fixedCols.Add(c)
            ElseIf mColX(c) + mColW(c) > mView.Left + mFixedW AndAlso mColX(c) < mView.Right Then
                scrollCols.Add(c)
            End If
        Next
        Dim fw As Integer = Math.Min(mFixedW, mView.Width)
        Dim fh As Integer = Math.Min(mFixedH, mView.Height)
        DrawBlock(g, scrollRows, scrollCols, New Rectangle(mView.Left + fw, mView.Top + fh, mView.Width - fw, mView.Height - fh))
        DrawBlock(g, scrollRows, fixedCols, New Rectangle(mView.Left, mView.Top + fh, fw, mView.Height - fh))
        DrawBlock(g, fixedRows, scrollCols, New Rectangle(mView.Left + fw, mView.Top, mView.Width - fw, fh))
        DrawBlock(g, fixedRows, fixedCols, New Rectangle(mView.Left, mView.Top, fw, fh))

        Select Case mBorderStyle
            Case Util.BaseControls.BorderStyleEnum.FixedSingle
                g.DrawRectangle(SystemPens.ControlDark, 0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            Case Util.BaseControls.BorderStyleEnum.Fixed3D
                ControlPaint.DrawBorder3D(g, ClientRectangle, Border3DStyle.Sunken)
        End Select
    End Sub

    Private Sub DrawBlock(ByVal g As Graphics, ByVal rows As List(Of KeyValuePair(Of Integer, Integer)), ByVal cols As List(Of Integer), ByVal clip As Rectangle)
        If clip.Width <= 0 OrElse clip.Height <= 0 Then Return
        For Each rp As KeyValuePair(Of Integer, Integer) In rows
            Dim h As Integer = RowList(rp.Key).Height
            If h <= 0 Then Continue For
            For Each c As Integer In cols
                Dim rect As New Rectangle(mColX(c), rp.Value, mColW(c), h)
                If Not rect.IntersectsWith(clip) Then Continue For
                g.SetClip(Rectangle.Intersect(rect, clip))
                DrawCell(g, rp.Key, c, rect)
            Next
        Next
        g.ResetClip()
    End Sub

    Private Sub DrawCell(ByVal g As Graphics, ByVal r As Integer, ByVal c As Integer, ByVal rect As Rectangle)
        Dim st As CellStyle = ResolveStyle(r, c, True)
        Using b As New SolidBrush(st.BackColor)
            g.FillRectangle(b, rect)
        End Using
        Dim text As String = CellText(r, c)
        ' Unlike C1FlexGrid, where a handler can set Handled to draw the cell itself and stop the
        ' default drawing, this stub has no Handled flag. It fills the background before raising
        ' the event and then always draws the glyph, image, text, button and border over whatever
        ' the handler drew. Only the handler's Text is used.
        If mDrawMode = DrawModeEnum.OwnerDraw Then
            Dim clip As Region = g.Clip
            Dim e As New OwnerDrawCellEventArgs(g, r, c, text)
            RaiseEvent OwnerDrawCell(Me, e)
            text = If(e.Text, "")
            g.Clip = clip
        End If
        Dim parts As CellParts = CellLayout(r, c, rect, st)
        If Not parts.Glyph.IsEmpty AndAlso (mTree.Style And TreeStyleFlags.Symbols) <> 0 AndAlso NodeHasChildren(r) Then
            DrawGlyph(g, parts.Glyph, RowList(r).mCollapsed)
        End If
        Dim img As Image = CellImage(RowList(r), c)
        If img IsNot Nothing Then g.DrawImage(img, parts.Image)
        If text <> "" AndAlso parts.Text.Width > 0 Then
            Using fmt As StringFormat = TextFormat(st), fb As New SolidBrush(st.ForeColor)
                g.DrawString(text, st.Font, fb, CType(parts.Text, RectangleF), fmt)
            End Using
        End If
        If Not parts.Button.IsEmpty Then DrawCellButton(g, parts.Button, ComboListFor(r, c) = "...")
        DrawBorder(g, rect, st.Border)
        If mCur IsNot Nothing AndAlso r = mCur.mIndex Then
            If c = mCol AndAlso mFocusRect <> FocusRectEnum.None AndAlso Focused AndAlso mEditor Is Nothing Then
                Dim fr As Rectangle = rect
                fr.Inflate(-1, -1)
                If mFocusRect = FocusRectEnum.Light Then
                    ControlPaint.DrawFocusRectangle(g, fr)
                Else
                    fr.Width -= 1 : fr.Height -= 1
                    g.DrawRectangle(SystemPens.WindowFrame, fr)
                End If
            End If
            If mShowCursor AndAlso c = 0 AndAlso mCols.Fixed > 0 AndAlso rect.Width >= 6 Then
                Dim cy As Integer = rect.Y + rect.Height \ 2
                Dim cx As Integer = rect.X + (rect.Width - 4) \ 2
                g.FillPolygon(SystemBrushes.ControlText, New Point() {New Point(cx, cy - 4), New Point(cx + 4, cy), New Point(cx, cy + 4)})
            End If
        End If
    End Sub

    Private Shared Function TextFormat(ByVal st As CellStyle) As StringFormat
        Dim f As New StringFormat
        Dim a As Integer = CInt(st.TextAlign)
        Dim horiz() As StringAlignment = {StringAlignment.Near, StringAlignment.Center, StringAlignment.Far}
        f.Alignment = horiz(a \ 3)
        f.LineAlignment = horiz(a Mod 3)
        f.Trimming = st.Trimming
        If Not st.WordWrap Then f.FormatFlags = StringFormatFlags.NoWrap
        Return f
    End Function

    Private Shared Sub DrawGlyph(ByVal g As Graphics, ByVal r As Rectangle, ByVal collapsed As Boolean)
        g.FillRectangle(SystemBrushes.Window, r)
        g.DrawRectangle(SystemPens.ControlDark, r.X, r.Y, r.Width - 1, r.Height - 1)
        Dim cx As Integer = r.X + r.Width \ 2
        Dim cy As Integer = r.Y + r.Height \ 2
        g.DrawLine(SystemPens.ControlText, r.X + 2, cy, r.Right - 3, cy)
        If collapsed Then g.DrawLine(SystemPens.ControlText, cx, r.Y + 2, cx, r.Bottom - 3)
    End Sub

    Private Sub DrawCellButton(ByVal g As Graphics, ByVal r As Rectangle, ByVal ellipsis As Boolean)
        If Not ellipsis Then
            ControlPaint.DrawComboButton(g, r, ButtonState.Normal)
            Return
        End If
        ControlPaint.DrawButton(g, r, ButtonState.Normal)
        If mCellButtonImage IsNot Nothing Then
            Dim sz As Size = ImageSize(mCellButtonImage, r.Height - 2)
            If sz.Width > r.Width - 2 Then sz = New Size(r.Width - 2, Math.Max(1, sz.Height * (r.Width - 2) \ Math.Max(1, sz.Width)))
            g.DrawImage(mCellButtonImage, r.X + (r.Width - sz.Width) \ 2, r.Y + (r.Height - sz.Height) \ 2, sz.Width, sz.Height)
        Else
            Dim cy As Integer = r.Y + r.Height \ 2
            For i As Integer = -1 To 1
                g.FillRectangle(SystemBrushes.ControlText, r.X + r.Width \ 2 + i * 3 - 1, cy, 2, 2)
            Next
        End If
    End Sub

    ''' <summary>Flat/Double borders are lines on the right and bottom edges (as Direction allows);
    ''' Raised/Inset are light and dark edges.</summary>
    Private Shared Sub DrawBorder(ByVal g As Graphics, ByVal rect As Rectangle, ByVal b As CellBorder)
        Dim w As Integer = b.Width
        If b.Style = BorderStyleEnum.None OrElse w <= 0 Then Return
        Dim horiz As Boolean = b.Direction <> BorderDirEnum.Vertical
        Dim vert As Boolean = b.Direction <> BorderDirEnum.Horizontal
        Select Case b.Style
            Case BorderStyleEnum.Flat, BorderStyleEnum.Double
                Using br As New SolidBrush(b.Color)
                    If vert Then g.FillRectangle(br, rect.Right - w, rect.Top, w, rect.Height)
                    If horiz Then g.FillRectangle(br, rect.Left, rect.Bottom - w, rect.Width, w)
                    If b.Style = BorderStyleEnum.Double Then
                        If vert Then g.FillRectangle(br, rect.Right - 3 * w, rect.Top, w, rect.Height)
                        If horiz Then g.FillRectangle(br, rect.Left, rect.Bottom - 3 * w, rect.Width, w)
                    End If
                End Using
            Case BorderStyleEnum.Raised, BorderStyleEnum.Inset
                Dim light As Color = SystemColors.ControlLightLight
                Dim dark As Color = b.Color
                If b.Style = BorderStyleEnum.Inset Then
                    light = b.Color
                    dark = SystemColors.ControlLightLight
                End If
                Using lb As New SolidBrush(light), db As New SolidBrush(dark)
                    If horiz Then
                        g.FillRectangle(lb, rect.Left, rect.Top, rect.Width, w)
                        g.FillRectangle(db, rect.Left, rect.Bottom - w, rect.Width, w)
                    End If
                    If vert Then
                        g.FillRectangle(lb, rect.Left, rect.Top, w, rect.Height)
                        g.FillRectangle(db, rect.Right - w, rect.Top, w, rect.Height)
                    End If
                End Using
        End Select
    End Sub
End Class
