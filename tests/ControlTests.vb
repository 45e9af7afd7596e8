''' <summary>The library's other controls on a shown form, with input through their own message handling.</summary>
Public Class ControlTests

    ''' <summary>
    ''' A shown control is measured before and after new text: the AutoSize label should grow
    ''' sideways, and the word-wrapped label should grow only downward.
    ''' </summary>
    <Fact>
    Public Sub Label_AutoSizeFollowsText_AndHeightGrowsForWrappedText()
        Run(Sub()
                Dim sized As New FrontierLabelControl() With {.AutoSize = True, .Text = "Hi"}
                ' Height 5 is only a starting value. With AutoSizeHeightToText the height should
                ' follow the wrapped text, while the Width of 60 stays fixed.
                Dim wrapped As New FrontierLabelControl() With {.UseAliasedText = False, .WordWrap = True, .AutoSizeHeightToText = True, .Width = 60, .Height = 5}
                Host(sized, wrapped)
                ' The width is read after Host has shown the form, so the baseline comes from a
                ' laid-out control.
                Dim shortWidth = sized.Width
                sized.Text = "Hi there, a longer line"
                Assert.True(sized.Width > shortWidth)

                wrapped.Text = "one"
                Dim oneLine = wrapped.Height
                ' This text cannot fit on one 60-pixel line, so it must wrap and push the height
                ' past the one-line value. The width assertion below checks that wrapping did not
                ' widen the label instead.
                wrapped.Text = "many words that cannot stand on a single sixty pixel line"
                Assert.True(wrapped.Height > oneLine)
                Assert.Equal(60, wrapped.Width)
            End Sub)
    End Sub

    <Fact>
    Public Sub Label_SnapsToItsParentsColour_UntilTheCallerSetsOne()
        Run(Sub()
                ' One label sits in a plain Panel and the other in a balloon control. The Panel
                ' label should take the Panel's BackColor, and the balloon label should take
                ' BalloonBackColor.
                Dim inPanel As New FrontierLabelControl() With {.SnapBackColorToParent = True}
                Dim p As New Panel() With {.BackColor = Color.Blue}
                p.Controls.Add(inPanel)
                Dim inBalloon As New FrontierLabelControl() With {.SnapBackColorToParent = True}
                Dim balloon As New FrontierRgnwndControl() With {.BalloonBackColor = Color.Pink}
                balloon.Controls.Add(inBalloon)
                Host(p, balloon)
                Assert.Equal(Color.Blue, inPanel.BackColor)
                Assert.Equal(Color.Pink, inBalloon.BackColor)

                ' Setting BackColor by hand counts as the caller's choice. The later change of the
                ' parent to Orange, and turning SnapBackColorToParent on again, must both leave
                ' Green in place.
                inPanel.BackColor = Color.Green
                p.BackColor = Color.Orange
                inPanel.SnapBackColorToParent = True
                Assert.Equal(Color.Green, inPanel.BackColor)
            End Sub)
    End Sub

    <Fact>
    Public Sub Rgnwnd_MovesChildrenIntoItsPanel_AndColoursThemUnlessSet()
        Run(Sub()
                ' plain has no colour of its own and own sets Green, so only plain should take the
                ' balloon colour, both at first and after BalloonBackColor changes.
                Dim r As New FrontierRgnwndControl() With {.BalloonBackColor = Color.Pink}
                Dim plain As New Button()
                Dim own As New Button() With {.BackColor = Color.Green}
                r.Controls.Add(plain)
                r.Controls.Add(own)
                Host(r)
                ' Buttons added straight to the balloon end up parented to its ContentPanel, not
                ' to the balloon itself.
                Assert.Same(r.ContentPanel, plain.Parent)
                Assert.Same(r.ContentPanel, own.Parent)
                Assert.Equal(Color.Pink, plain.BackColor)
                Assert.Equal(Color.Green, own.BackColor)
                r.BalloonBackColor = Color.Yellow
                Assert.Equal(Color.Yellow, plain.BackColor)
                Assert.Equal(Color.Green, own.BackColor)
            End Sub)
    End Sub

    <Fact>
    Public Sub Rgnwnd_PaddingFollowsTheDipAndBorder()
        Run(Sub()
                Dim r As New FrontierRgnwndControl()
                ' The defaults give 9 on three sides and 19 at the bottom, which is 10 more, just
                ' as the dip side gets extra room further down.
                Assert.Equal(New Padding(9, 9, 9, 19), r.Padding)
                r.DipSide = FrontierRgnwndControl.DipSideEnum.Left
                r.DipHeight = 12
                r.BorderWidth = 3
                ' With BorderWidth 3 the plain sides expect 11, and the left side, now the dip
                ' side, expects 11 + DipHeight 12 = 23.
                Assert.Equal(New Padding(23, 11, 11, 11), r.Padding)
                r.DipStyle = FrontierRgnwndControl.DipStyleEnum.None
                ' With no dip, every side falls back to 11, so DipHeight no longer counts.
                Assert.Equal(New Padding(11, 11, 11, 11), r.Padding)
            End Sub)
    End Sub

    <Fact>
    Public Sub Rgnwnd_PaintsItsBodyInTheBalloonColour()
        Run(Sub()
                ' A distinct colour and a fixed 120 by 80 size make the three sampled pixels below
                ' predictable.
                Dim r As New FrontierRgnwndControl() With {.BalloonBackColor = Color.FromArgb(10, 200, 30), .Size = New Size(120, 80)}
                Host(r)
                Using bmp As New Bitmap(r.Width, r.Height)
                    r.DrawToBitmap(bmp, New Rectangle(Point.Empty, r.Size))
                    ' Point (60, 30) lies inside the body and (60, 0) on the top edge where the
                    ' border is drawn. Point (1, 1) is a corner outside the drawn shape, so its
                    ' alpha is 0.
                    Assert.Equal(r.BalloonBackColor.ToArgb(), bmp.GetPixel(60, 30).ToArgb())
                    Assert.Equal(r.BalloonBorderColor.ToArgb(), bmp.GetPixel(60, 0).ToArgb())
                    Assert.Equal(0, bmp.GetPixel(1, 1).A)
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub Checkbox_UserClickOrSpace_TogglesWhenTheAnimationEnds_WithItsSound()
        Run(Sub()
                Dim cb As New FrontierCheckboxControl() With {.Size = New Size(100, 20)}
                Dim changes = 0
                AddHandler cb.CheckedChanged, Sub() changes += 1
                Host(cb)
                ' The click starts an animation, so Checked is still False right after Click and
                ' turns True only once pumping has let the animation end. The console text
                ' captured meanwhile shows that the sound was played.
                Dim mixer = ConsoleOf(Sub()
                                          Click(cb)
                                          Assert.False(cb.Checked)
                                          Assert.True(WaitUntil(Function() cb.Checked))
                                      End Sub)
                Assert.Contains("DsWavMixer: played", mixer)
                ' One toggle raises CheckedChanged exactly once.
                Assert.Equal(1, changes)

                ' Space toggles the same way a click does, back to unchecked once the animation
                ' ends.
                Key(cb, Keys.Space)
                Assert.True(WaitUntil(Function() Not cb.Checked))
                Assert.Equal(2, changes)
            End Sub)
    End Sub

    <Fact>
    Public Sub Checkbox_ReleaseOutsideOrDisabled_ChangesNothing_AndCodeChangesAtOnce()
        Run(Sub()
                Dim cb As New FrontierCheckboxControl() With {.Size = New Size(100, 20)}
                Dim changes = 0
                AddHandler cb.CheckedChanged, Sub() changes += 1
                Host(cb)
                ' A key up whose key down went elsewhere.
                Send(cb, &H101, Keys.Space, 1)
                ' Pumping for 300 ms gives any wrongly started animation time to end before the
                ' next checks.
                Pump(300)
                ' The press lands inside the 100-pixel-wide box at (5, 5), but the release comes
                ' at x = 300, outside it, so nothing toggles.
                MouseDown(cb, 5, 5)
                MouseUp(cb, 300, 5)
                ' A disabled checkbox ignores a full click.
                cb.Enabled = False
                Click(cb)
                Pump(200)
                Assert.False(cb.Checked)
                Assert.Equal(0, changes)

                ' Set from code, Checked changes at once with no animation, and CheckedChanged
                ' fires exactly once.
                cb.Checked = True
                Assert.True(cb.Checked)
                Assert.Equal(1, changes)
            End Sub)
    End Sub

    <Fact>
    Public Sub Buttons_RaiseClickOnceWhenThePressAnimationEnds()
        Run(Sub()
                ' Both button types go through the same checks, each on its own host form.
                For Each b As Control In New Control() {New FrontierOfficeButtonControl(), New FrontierRgnwndButtonControl()}
                    b.Size = New Size(80, 24)
                    Dim clicks = 0
                    AddHandler b.Click, Sub() clicks += 1
                    Host(b)
                    Click(b)
                    ' Click is not raised on mouse up, only when the press animation ends, so the
                    ' count is still 0 here.
                    Assert.Equal(0, clicks)
                    Assert.True(WaitUntil(Function() clicks > 0))
                    ' The extra pump makes sure the animation raises Click once and not again
                    ' afterwards.
                    Pump(150)
                    Assert.Equal(1, clicks)

                    ' A key up whose key down went elsewhere does nothing; a whole key press clicks.
                    Send(b, &H101, Keys.Enter, 1)
                    Pump(150)
                    Assert.Equal(1, clicks)
                    ' Key sends both key down and key up, which counts as a whole press.
                    Key(b, Keys.Enter)
                    Assert.True(WaitUntil(Function() clicks = 2))

                    ' A press released outside the button must leave the count at 2. So must a
                    ' click followed at once by disabling the button, because disabling before the
                    ' animation ends cancels that pending Click.
                    MouseDown(b, 5, 5)
                    MouseUp(b, 300, 5)
                    Click(b)
                    b.Enabled = False
                    Pump(200)
                    Assert.Equal(2, clicks)
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub Scrollbar_KeysMoveBySmallAndLargeChange_WithinItsRange()
        Run(Sub()
                Dim sb As New FrontierScrollbarControl() With {.Size = New Size(150, 24), .Minimum = 0, .Maximum = 20, .SmallChange = 2, .LargeChange = 7}
                Dim changes = 0
                AddHandler sb.ValueChanged, Sub() changes += 1
                Host(sb)
                ' With range 0 to 20 and steps of 2 and 7: Right gives 0 + 2 = 2, PageUp gives 2 +
                ' 7 = 9, Left gives 9 - 2 = 7 and PageDown gives 7 - 7 = 0.
                Key(sb, Keys.Right)
                Assert.Equal(2, sb.Value)
                Key(sb, Keys.PageUp)
                Assert.Equal(9, sb.Value)
                Key(sb, Keys.Left)
                Key(sb, Keys.PageDown)
                Assert.Equal(0, sb.Value)
                ' Each of the four keys changed the value, so ValueChanged fired four times.
                Assert.Equal(4, changes)

                ' Upright, the minimum is at the top, so Down and PageDown move the thumb down.
                Dim upright As New FrontierScrollbarControl() With {.Orientation = FrontierScrollbarControl.FrontierBobScrollbarOrientation.Vertical, .Maximum = 20, .SmallChange = 2, .LargeChange = 7}
                Host(upright)
                ' Down gives 2 and PageDown gives 2 + 7 = 9; Up then gives 9 - 2 = 7.
                Key(upright, Keys.Down)
                Key(upright, Keys.PageDown)
                Assert.Equal(9, upright.Value)
                Key(upright, Keys.Up)
                Assert.Equal(7, upright.Value)

                ' Out-of-range values are clamped: 99 becomes the maximum 20, and lowering Maximum
                ' to 10 pulls Value down to 10. Raising Minimum to 15 pushes Value up to 15 and
                ' lifts Maximum to 15, so the range stays valid.
                sb.Value = 99
                Assert.Equal(20, sb.Value)
                sb.Maximum = 10
                Assert.Equal(10, sb.Value)
                sb.Minimum = 15
                Assert.Equal(15, sb.Value)
                Assert.Equal(15, sb.Maximum)
            End Sub)
    End Sub

    <Fact>
    Public Sub Notebook_PaddingFollowsThePage_SoDockedChildrenSitInside()
        Run(Sub()
                ' A child docked with Fill should take exactly the client area left inside the
                ' padding.
                Dim nb As New FrontierNotebookPanelControl() With {.Size = New Size(200, 150)}
                Dim child As New Panel() With {.Dock = DockStyle.Fill}
                nb.Controls.Add(child)
                Host(nb)
                Assert.Equal(New Padding(4, 10, 6, 6), nb.Padding)
                ' The child's bounds are 200 by 150 minus the padding: width 200 - 4 - 6 = 190 and
                ' height 150 - 10 - 6 = 134, starting at (4, 10).
                Assert.Equal(New Rectangle(4, 10, 190, 134), child.Bounds)
                ' Padding is expected to update as soon as the page properties change, with no
                ' pump in between.
                nb.PageTop = 20
                nb.PageOffset = 5
                Assert.Equal(New Padding(4, 26, 9, 9), nb.Padding)
            End Sub)
    End Sub

    <Fact>
    Public Sub CursorControl_GivesClickableAndUnclickableCursors_AlsoToLaterControls()
        Run(Sub()
                Dim button As New Button()
                Dim panel As New Panel()
                Dim text As New TextBox() With {.Cursor = Cursors.Cross}
                ' Placed on the same form, this control sets cursors on its siblings and on the
                ' form. Buttons get ClickableCursor, while the panel and the form get
                ' UnclickableCursor.
                Dim rules As New FrontierActorCursorControl()
                Dim f = Host(button, panel, text, rules)
                Assert.Same(rules.ClickableCursor, button.Cursor)
                Assert.Same(rules.UnclickableCursor, panel.Cursor)
                Assert.Same(rules.UnclickableCursor, f.Cursor)
                ' A control whose Cursor was already set keeps it.
                Assert.Same(Cursors.Cross, text.Cursor)

                ' A control added after hosting, even one nested inside panel, still gets the
                ' rule.
                Dim later As New Button()
                panel.Controls.Add(later)
                Assert.Same(rules.ClickableCursor, later.Cursor)

                ' With ApplyToChildren off, newly added controls are left alone.
                rules.ApplyToChildren = False
                Dim ignored As New Button()
                panel.Controls.Add(ignored)
                Assert.NotSame(rules.ClickableCursor, ignored.Cursor)
            End Sub)
    End Sub
End Class
