' Stand-in for Internet Explorer's window: a plain form with an address box and the page's links,
' buttons and form fields as ordinary controls; every act there goes through WebBrowser.User*.
Imports System.Collections.Generic
Imports System.Drawing
Imports mshtml

Namespace SHDocVw

    Friend Class BrowserForm
        Inherits Form
        Private ReadOnly B As WebBrowser
        Private ReadOnly Addr As New TextBox With {.Dock = DockStyle.Fill}
        Private ReadOnly Page As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoScroll = True, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        ''' <summary>Each keeps one control in step with its element's DOM value.</summary>
        Private ReadOnly Sync As New List(Of Action)
        ''' <summary>
        ''' The controls follow DOM values by polling every 300 ms in this stub, so a value changed
        ''' through the object model shows on screen up to that long afterwards, whereas Internet
        ''' Explorer repaints at once.
        ''' </summary>
        Private ReadOnly Tmr As New Timer With {.Interval = 300}

        Friend Sub New(b As WebBrowser)
            Me.B = b
            Size = New Size(640, 480)
            Dim go As New Button With {.Text = "Go", .Dock = DockStyle.Right}
            Dim bar As New Panel With {.Dock = DockStyle.Top, .Height = Addr.Height + 6}
            bar.Controls.Add(Addr)
            bar.Controls.Add(go)
            Controls.Add(Page)
            Controls.Add(bar)
            AddHandler go.Click, Sub() B.UserNavigate(Addr.Text)
            AddHandler Addr.KeyDown, Sub(s, k)
                                         If k.KeyCode <> Keys.Enter Then Return
                                         k.SuppressKeyPress = True
                                         B.UserNavigate(Addr.Text)
                                     End Sub
            AddHandler Tmr.Tick, Sub() Array.ForEach(Sync.ToArray(), Sub(a) a())
            Tmr.Start()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                BeginInvoke(New MethodInvoker(AddressOf B.Quit))
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Tmr.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>Shows the loaded page's controls, frames' contents included.</summary>
        Friend Sub Rebuild(d As HTMLDocumentClass)
            Page.SuspendLayout()
            While Page.Controls.Count > 0
                Page.Controls(0).Dispose()
            End While
            Sync.Clear()
            Addr.Text = B.LocationURL
            AddDoc(d)
            Page.ResumeLayout()
        End Sub

        ''' <summary>
        ''' Unlike Internet Explorer, which renders the whole page, this stub shows only links with
        ''' an href, buttons, text fields, check boxes, radio buttons and selects as plain controls.
        ''' It skips hidden and file inputs, and lists each frame's contents inline in the same
        ''' panel rather than in a frame of its own.
        ''' </summary>
        Private Sub AddDoc(d As HTMLDocumentClass)
            For Each el In d.Elems(d.Doc.DocumentNode, True)
                Dim t = el.type
                Select Case el.N.Name
                    Case "a"
                        If el.N.Attributes("href") Is Nothing Then Continue For
                        Dim l As New LinkLabel With {.Text = If(el.outerText.Trim() = "", el.Attr("href"), el.outerText.Trim()), .AutoSize = True}
                        AddHandler l.LinkClicked, Sub() B.UserClick(el)
                        Page.Controls.Add(l)
                    Case "button"
                        AddButton(el, el.outerText.Trim())
                    Case "input"
                        Select Case t
                            Case "submit", "button", "image", "reset"
                                AddButton(el, If(el.value = "", t, el.value))
                            Case "checkbox", "radio"
                                Dim c As ButtonBase
                                If t = "radio" Then c = New RadioButton With {.AutoCheck = False} Else c = New CheckBox With {.AutoCheck = False}
                                c.Text = el.name & "=" & el.value
                                c.AutoSize = True
                                AddHandler c.Click, Sub() B.UserClick(el)
                                Sync.Add(Sub()
                                             Dim v = el.checked
                                             If TypeOf c Is RadioButton Then CType(c, RadioButton).Checked = v Else CType(c, CheckBox).Checked = v
                                         End Sub)
                                Page.Controls.Add(c)
                            Case "hidden", "file"
                            Case Else
                                AddText(el, t = "password", False)
                        End Select
                    Case "textarea"
                        AddText(el, False, True)
                    Case "select"
                        Page.Controls.Add(New Label With {.Text = el.name, .AutoSize = True})
                        Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
                        For Each o In el.Opts
                            c.Items.Add(o.InnerText.Trim())
                        Next
                        AddHandler c.SelectedIndexChanged, Sub()
                                                               If c.SelectedIndex <> el.SelIdx Then B.UserType(el, HTMLElementClass.OptVal(el.Opts(c.SelectedIndex)))
                                                           End Sub
                        Sync.Add(Sub() If c.SelectedIndex <> el.SelIdx Then c.SelectedIndex = el.SelIdx)
                        Page.Controls.Add(c)
                    Case "frame", "iframe"
                        Dim w = d.FrameList.Find(Function(x) x.Node Is el.N)
                        If w IsNot Nothing Then AddDoc(CType(w.document, HTMLDocumentClass))
                End Select
            Next
        End Sub

        Private Sub AddButton(el As HTMLElementClass, text As String)
            Dim c As New Button With {.Text = text, .AutoSize = True}
            AddHandler c.Click, Sub() B.UserClick(el)
            Page.Controls.Add(c)
        End Sub

        Private Sub AddText(el As HTMLElementClass, pwd As Boolean, multi As Boolean)
            Page.Controls.Add(New Label With {.Text = el.name, .AutoSize = True})
            Dim c As New TextBox With {.Width = 300, .Multiline = multi, .Height = If(multi, 60, 20), .Text = el.value}
            If pwd Then c.PasswordChar = "*"c
            AddHandler c.TextChanged, Sub() If c.Text <> el.value Then B.UserType(el, c.Text)
            AddHandler c.KeyDown, Sub(s, k)
                                      If k.KeyCode <> Keys.Enter OrElse multi Then Return
                                      k.SuppressKeyPress = True
                                      B.UserEnter(el)
                                  End Sub
            Sync.Add(Sub() If c.Text <> el.value Then c.Text = el.value)
            Page.Controls.Add(c)
        End Sub
    End Class

End Namespace
