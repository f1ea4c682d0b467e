Imports System.IO

Partial Public Class MainForm
#Region "Grid Configuration"
    ''' <summary>
    ''' Columns are built by hand and bound by DataPropertyName, so each name must match a property
    ''' of the items in _bindingSource for its cells to fill. The nine fixed widths add up to 1236
    ''' pixels, and the Error column takes whatever width is left over.
    ''' </summary>
    Private Sub ConfigureGrid()
        _grid.Dock = DockStyle.Fill
        ' This is set before DataSource is assigned, so binding does not add a column for every
        ' public property of the bound items.
        _grid.AutoGenerateColumns = False
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        ' The grid is display-only. Selection is the only interaction, and it is read back through
        ' GetSelectedIds and GetSingleSelectedItem.
        _grid.ReadOnly = True
        _grid.MultiSelect = True
        _grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        _grid.BackgroundColor = Color.White
        _grid.BorderStyle = BorderStyle.None
        _grid.RowHeadersVisible = False
        ' With automatic row sizing off, every row keeps the 32-pixel template height even if the
        ' text is longer. WrapMode False below also keeps long URLs and errors on one line.
        _grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        _grid.RowTemplate.Height = 32
        _grid.GridColor = Color.FromArgb(229, 231, 235)
        _grid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        _grid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        _grid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(245, 250, 251)
        _grid.ColumnHeadersDefaultCellStyle.ForeColor = Color.FromArgb(55, 65, 81)
        _grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        ' WinForms ignores custom header colors while visual styles are on for headers, so this
        ' must be False for the header style above to show.
        _grid.EnableHeadersVisualStyles = False
        _grid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(221, 245, 248)
        _grid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(17, 24, 39)
        _grid.DefaultCellStyle.ForeColor = Color.FromArgb(31, 41, 55)
        _grid.DefaultCellStyle.BackColor = Color.White
        _grid.DefaultCellStyle.Font = New Font("Segoe UI", 8.5F, FontStyle.Regular)
        _grid.DefaultCellStyle.Padding = New Padding(4, 0, 4, 0)
        _grid.DefaultCellStyle.WrapMode = DataGridViewTriState.False
        _grid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(249, 252, 252)

        ' The item type is named before binding, so that Mono's grid finds the properties that the
        ' columns' DataPropertyName values refer to.
        _bindingSource.DataSource = GetType(DownloadItem)
        _grid.DataSource = _bindingSource
        ' This clears any columns already in the grid, so the grid ends up with exactly the ten
        ' columns below even if this method runs again.
        _grid.Columns.Clear()

        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "ID", .DataPropertyName = "Id", .Width = 64})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "File Name", .DataPropertyName = "FileName", .Width = 210})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "URL", .DataPropertyName = "Url", .Width = 330})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Status", .DataPropertyName = "StatusText", .Width = 108})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Progress", .DataPropertyName = "ProgressText", .Width = 88})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Downloaded", .DataPropertyName = "DownloadedText", .Width = 110})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Total Size", .DataPropertyName = "TotalText", .Width = 108})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Resume", .DataPropertyName = "ResumeText", .Width = 74})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Schedule", .DataPropertyName = "ScheduledText", .Width = 144})
        _grid.Columns.Add(New DataGridViewTextBoxColumn() With {.HeaderText = "Error", .DataPropertyName = "ErrorMessage", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
    End Sub
#End Region

#Region "Icon & UI Helpers"
    ''' <summary>
    ''' Returns a new size-by-size bitmap for each call and does not cache it. It returns Nothing if
    ''' the file is missing or if any step throws, and callers must handle that.
    ''' </summary>
    Private Shared Function LoadSvgIcon(iconName As String, size As Integer, color As Color) As Image
        Try
            ' Icons are looked up next to the executable, for example Resources\Icons\folder.svg
            ' for iconName "folder".
            Dim svgPath = Path.Combine(Application.StartupPath, "Resources", "Icons", iconName & ".svg")
            If Not File.Exists(svgPath) Then
                Return Nothing
            End If

            Dim svgContent = File.ReadAllText(svgPath)
            ' The color is turned into an #RRGGBB string and the alpha is dropped. For example,
            ' RGB 55,65,81 becomes #374151. Only fills and strokes written as currentColor are
            ' tinted; other colors in the file stay as they are.
            svgContent = svgContent.Replace("currentColor", String.Format("#{0:X2}{1:X2}{2:X2}", color.R, color.G, color.B))

            Dim bytes = System.Text.Encoding.UTF8.GetBytes(svgContent)
            Using stream As New MemoryStream(bytes)
                Dim svgDoc = Svg.SvgDocument.Open(Of Svg.SvgDocument)(stream)
                ' Setting both dimensions to size pixels scales the drawing to fill the whole
                ' bitmap, whatever size the SVG declares.
                svgDoc.Width = New Svg.SvgUnit(Svg.SvgUnitType.Pixel, size)
                svgDoc.Height = New Svg.SvgUnit(Svg.SvgUnitType.Pixel, size)

                Dim bitmap As New Bitmap(size, size)
                Using g = Graphics.FromImage(bitmap)
                    g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    svgDoc.Draw(g)
                End Using
                Return bitmap
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Base style shared by the top-bar and sidebar builders, which start from this button and then
    ''' override its sizing. When iconName is given, two spaces are added before the text to
    ''' separate it from the image. The spaces are added even if the icon fails to load.
    ''' </summary>
    Private Shared Function BuildActionButton(text As String, handler As EventHandler, Optional iconName As String = Nothing) As Button
        Dim button As New Button()
        button.Text = If(iconName IsNot Nothing, "  " & text, text)
        button.AutoSize = True
        button.AutoSizeMode = AutoSizeMode.GrowAndShrink
        button.Height = 34
        button.MinimumSize = New Size(0, 34)
        button.BackColor = Color.Transparent
        button.ForeColor = Color.FromArgb(55, 65, 81)
        button.FlatStyle = FlatStyle.Flat
        button.UseVisualStyleBackColor = False
        ' GDI+ text rendering is used here. The top-bar and sidebar variants switch back to GDI
        ' rendering.
        button.UseCompatibleTextRendering = True
        button.TextAlign = ContentAlignment.MiddleCenter
        button.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        button.Margin = New Padding(0, 0, 4, 8)
        button.Padding = New Padding(12, 0, 12, 0)
        button.Cursor = Cursors.Hand

        If iconName IsNot Nothing Then
            button.TextImageRelation = TextImageRelation.ImageBeforeText
            ' The icon is tinted with the ForeColor set above. Later changes to ForeColor do not
            ' re-tint an image that is already assigned.
            Dim icon = LoadSvgIcon(iconName, 16, button.ForeColor)
            If icon IsNot Nothing Then button.Image = icon
        End If

        button.FlatAppearance.BorderSize = 0
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(243, 244, 246)
        ' The handler is attached here, so the caller needs no separate wiring. Passing Nothing
        ' attaches no handler.
        AddHandler button.Click, handler
        Return button
    End Function

    ''' <summary>
    ''' The button has a fixed width-by-38 size instead of growing with its text. Both Size and
    ''' MinimumSize are set so layout cannot shrink it. The icon inside was tinted in
    ''' BuildActionButton with that method's gray text color, not the blue set here.
    ''' </summary>
    Private Shared Function BuildTopBarActionButton(text As String, handler As EventHandler, iconName As String, width As Integer) As Button
        Dim button = BuildActionButton(text, handler, iconName)
        button.AutoSize = False
        button.Size = New Size(width, 38)
        button.MinimumSize = New Size(width, 38)
        button.Margin = New Padding(0, 0, 8, 0)
        button.Padding = New Padding(10, 0, 10, 0)
        button.TextAlign = ContentAlignment.MiddleCenter
        button.ImageAlign = ContentAlignment.MiddleLeft
        button.TextImageRelation = TextImageRelation.ImageBeforeText
        button.UseCompatibleTextRendering = False
        button.BackColor = Color.White
        button.ForeColor = Color.FromArgb(37, 99, 235)
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.BorderColor = Color.FromArgb(191, 219, 254)
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(239, 246, 255)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(219, 234, 254)
        button.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        Return button
    End Function

    Private Shared Sub ApplyAccentButtonStyle(button As Button, backColor As Color, borderColor As Color, foreColor As Color, Optional iconName As String = Nothing)
        button.BackColor = backColor
        button.ForeColor = foreColor
        button.FlatAppearance.BorderSize = 1
        button.FlatAppearance.BorderColor = borderColor
        ' Hover uses the same color as the resting background, so the accent button does not
        ' visibly change on mouse-over.
        button.FlatAppearance.MouseOverBackColor = backColor
        ' The image is replaced only when iconName is given. Otherwise any existing image keeps
        ' the tint it was created with.
        If iconName IsNot Nothing Then
            Dim icon = LoadSvgIcon(iconName, 16, foreColor)
            If icon IsNot Nothing Then button.Image = icon
        End If
    End Sub

    ''' <summary>
    ''' Children are placed at absolute positions. The 48-pixel accent square sits at x 20, and the
    ''' title and value start at x 84, leaving a 16-pixel gap. The panel's Padding affects only
    ''' docked children, so it does not move them.
    ''' </summary>
    Private Shared Function BuildStatCard(title As String, valueLabel As Label, accent As Color, iconName As String, Optional isFirst As Boolean = False) As Control
        Dim card As New Panel() With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(8, 0, 8, 16),
            .BackColor = Color.White,
            .Padding = New Padding(20, 16, 20, 16)
        }

        Dim iconPanel As New Panel() With {
            .BackColor = accent,
            .Size = New Size(48, 48),
            .Location = New Point(20, 20)
        }

        ' The 24-pixel white icon at offset 12 is centered in the 48-pixel square, because (48 -
        ' 24) / 2 = 12.
        Dim iconPic As New PictureBox() With {
            .Size = New Size(24, 24),
            .Location = New Point(12, 12),
            .Image = LoadSvgIcon(iconName, 24, Color.White),
            .SizeMode = PictureBoxSizeMode.Zoom
        }
        iconPanel.Controls.Add(iconPic)

        Dim titleLabel As New Label() With {
            .Text = title,
            .AutoSize = False,
            .Size = New Size(120, 20),
            .ForeColor = Color.FromArgb(107, 114, 128),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .Location = New Point(84, 20),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' The caller's label is reused rather than copied, so updating its Text later changes the
        ' card. The font set here replaces the 16-point font that BuildValueLabel gives it.
        valueLabel.Location = New Point(84, 40)
        valueLabel.Font = New Font("Segoe UI Semibold", 18.0F, FontStyle.Bold)

        card.Controls.Add(iconPanel)
        card.Controls.Add(titleLabel)
        card.Controls.Add(valueLabel)
        Return card
    End Function

    ''' <summary>
    ''' Starts at "0" and auto-sizes, so the label widens as larger counts are written into it.
    ''' </summary>
    Private Shared Function BuildValueLabel() As Label
        Return New Label() With {
            .AutoSize = True,
            .ForeColor = Color.FromArgb(17, 24, 39),
            .Font = New Font("Segoe UI Semibold", 16.0F, FontStyle.Bold),
            .Text = "0"
        }
    End Function

    ''' <summary>
    ''' Stacks a caption above the input: a 20-pixel caption row over a 36-pixel input row, 56
    ''' pixels in total. The input is styled first and then docked to fill its row, so the row
    ''' height, not the 34 set in ConfigureInputControl, decides its final height.
    ''' </summary>
    Private Shared Function BuildField(title As String, control As Control) As Control
        ConfigureInputControl(control)
        Dim host As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0, 0, 14, 0)
        }
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 20.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))

        Dim label As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(107, 114, 128),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .TextAlign = ContentAlignment.BottomLeft,
            .Padding = New Padding(0, 0, 0, 2)
        }
        host.Controls.Add(label, 0, 0)

        control.Dock = DockStyle.Fill
        control.Margin = New Padding(0)
        host.Controls.Add(control, 0, 1)

        Return host
    End Function

    ''' <summary>
    ''' Puts the caption beside the input. The caption column is a fixed labelWidth pixels wide, and
    ''' the input takes all remaining width.
    ''' </summary>
    Private Shared Function BuildInlineField(title As String, control As Control, labelWidth As Integer) As Control
        ConfigureInputControl(control)
        Dim host As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0, 0, 14, 0),
            .Padding = New Padding(0)
        }
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, labelWidth))
        host.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        host.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim label As New Label() With {
            .Text = title,
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .ForeColor = Color.FromArgb(107, 114, 128),
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        control.Dock = DockStyle.Fill
        control.Margin = New Padding(0)

        host.Controls.Add(label, 0, 0)
        host.Controls.Add(control, 1, 0)
        Return host
    End Function

    ''' <summary>
    ''' Applies shared font and colors and then per-type settings. Any control type not listed only
    ''' gets the common font, colors and 34-pixel height.
    ''' </summary>
    Private Shared Sub ConfigureInputControl(control As Control)
        control.Font = New Font("Segoe UI", 9.5F, FontStyle.Regular)
        control.BackColor = Color.White
        control.ForeColor = Color.FromArgb(31, 41, 55)

        If TypeOf control Is TextBox Then
            ' A single-line TextBox with AutoSize on keeps its height tied to its font, so
            ' AutoSize is switched off before Height is set.
            CType(control, TextBox).AutoSize = False
        End If
        control.Height = 34

        If TypeOf control Is ComboBox Then
            Dim combo = CType(control, ComboBox)
            combo.FlatStyle = FlatStyle.Standard
            combo.IntegralHeight = False
            combo.ItemHeight = 22
            ' DropDownList lets the user pick only from the items and not type free text. That
            ' keeps FindStringExact in ApplySidebarFilter matching real entries.
            combo.DropDownStyle = ComboBoxStyle.DropDownList
        ElseIf TypeOf control Is DateTimePicker Then
            Dim picker = CType(control, DateTimePicker)
            picker.CalendarForeColor = Color.FromArgb(31, 41, 55)
            picker.CalendarMonthBackground = Color.White
            picker.Format = DateTimePickerFormat.Custom
            ' Shows the date plus a 24-hour time to the minute, with no seconds.
            picker.CustomFormat = "yyyy-MM-dd HH:mm"
        ElseIf TypeOf control Is NumericUpDown Then
            Dim numeric = CType(control, NumericUpDown)
            numeric.BorderStyle = BorderStyle.FixedSingle
            numeric.TextAlign = HorizontalAlignment.Left
        ElseIf TypeOf control Is TextBox Then
            Dim textBox = CType(control, TextBox)
            textBox.BorderStyle = BorderStyle.FixedSingle
            textBox.Multiline = False
        End If
    End Sub

    ''' <summary>
    ''' The 190-pixel width matches the sidebar items and buttons, so headings line up with them.
    ''' </summary>
    Private Shared Function BuildSectionLabel(text As String) As Label
        Return New Label() With {
            .Text = text,
            .AutoSize = False,
            .Width = 190,
            .Height = 26,
            .ForeColor = Color.FromArgb(107, 114, 128),
            .Font = New Font("Segoe UI Semibold", 8.0F, FontStyle.Bold),
            .Padding = New Padding(0, 6, 0, 0),
            .Margin = New Padding(0, 0, 0, 8)
        }
    End Function

    Private Shared Function BuildSidebarCountLabel() As Label
        Return New Label() With {
            .Width = 54,
            .Dock = DockStyle.Right,
            .TextAlign = ContentAlignment.MiddleRight,
            .ForeColor = Color.FromArgb(75, 85, 99),
            .Font = New Font("Segoe UI Semibold", 8.6F, FontStyle.Bold),
            .Text = "0"
        }
    End Function

    ''' <summary>
    ''' Docking runs from the last control added to the first. The accent bar takes the left 4
    ''' pixels, the count label takes the right 54, and the title fills the rest. The caller keeps
    ''' the countLabel reference, so it can update the displayed count later.
    ''' </summary>
    Private Shared Function BuildSidebarItem(title As String, countLabel As Label, accentColor As Color, Optional selected As Boolean = False, Optional iconName As String = Nothing) As Control
        Dim item As New Panel() With {
            .Width = 190,
            .Height = 38,
            .BackColor = If(selected, Color.FromArgb(217, 242, 246), Color.Transparent),
            .Margin = New Padding(0, 0, 0, 6),
            .Padding = New Padding(0)
        }

        Dim accentBar As New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 4,
            .BackColor = accentColor
        }

        Dim titleLabel As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(55, 65, 81),
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .Padding = New Padding(12, 0, 0, 0)
        }

        If iconName IsNot Nothing Then
            ' The icon is not docked. It sits over the title label, with y 11 centering it in the
            ' 38-pixel row because (38 - 16) / 2 = 11. The 36-pixel left padding moves the title
            ' text past it.
            Dim icon As New PictureBox() With {
                .Size = New Size(16, 16),
                .Location = New Point(16, 11),
                .Image = LoadSvgIcon(iconName, 16, accentColor),
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            titleLabel.Padding = New Padding(36, 0, 0, 0)
            ' The icon is added before the title label, so it is higher in the z-order and draws
            ' in front of the label it overlaps.
            item.Controls.Add(icon)
        End If

        item.Controls.Add(titleLabel)
        item.Controls.Add(countLabel)
        item.Controls.Add(accentBar)

        Return item
    End Function

    ''' <summary>
    ''' A plain row with no count or accent bar. Its optional icon always uses one fixed teal tint,
    ''' not a color from the caller.
    ''' </summary>
    Private Shared Function BuildSidebarToolItem(title As String, Optional iconName As String = Nothing) As Control
        Dim item As New Panel() With {
            .Width = 190,
            .Height = 34,
            .BackColor = Color.Transparent,
            .Margin = New Padding(0, 0, 0, 4)
        }

        Dim titleLabel As New Label() With {
            .Text = title,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(75, 85, 99),
            .Font = New Font("Segoe UI", 8.8F, FontStyle.Regular),
            .Padding = New Padding(10, 0, 0, 0)
        }

        If iconName IsNot Nothing Then
            ' The icon is at y 9 to center it in this 34-pixel row, because (34 - 16) / 2 = 9.
            Dim icon As New PictureBox() With {
                .Size = New Size(16, 16),
                .Location = New Point(16, 9),
                .Image = LoadSvgIcon(iconName, 16, Color.FromArgb(32, 178, 170)),
                .SizeMode = PictureBoxSizeMode.Zoom
            }
            titleLabel.Padding = New Padding(34, 0, 0, 0)
            item.Controls.Add(icon)
        End If

        item.Controls.Add(titleLabel)
        Return item
    End Function

    Private Shared Function BuildSidebarActionButton(text As String, handler As EventHandler, Optional iconName As String = Nothing) As Button
        Dim button = BuildActionButton(text, handler, iconName)
        button.AutoSize = False
        ' Resetting Text removes the two leading spaces that BuildActionButton adds. Here
        ' ImageBeforeText provides the gap between icon and text instead.
        button.Text = text
        button.Width = 190
        button.Height = 38
        button.MinimumSize = New Size(190, 38)
        button.TextAlign = ContentAlignment.MiddleLeft
        button.ImageAlign = ContentAlignment.MiddleLeft
        button.TextImageRelation = TextImageRelation.ImageBeforeText
        button.Padding = New Padding(10, 0, 10, 0)
        button.UseCompatibleTextRendering = False
        button.Margin = New Padding(0, 0, 0, 6)
        Return button
    End Function
#End Region

#Region "Refresh & Selection"
    ''' <summary>
    ''' This can be called from any thread. The flag is always written on the UI thread through
    ''' BeginInvoke. Calls made before the window handle exists are dropped, because BeginInvoke
    ''' needs a handle.
    ''' </summary>
    Private Sub MarkPendingRefresh()
        If Not IsHandleCreated Then
            Return
        End If

        BeginInvoke(New Action(Sub()
                                   _pendingRefresh = True
                               End Sub))
    End Sub

    ''' <summary>
    ''' Returns one Id for each selected row whose bound item is a DownloadItem. It returns an empty
    ''' list when nothing is selected. The order follows SelectedRows, which is not necessarily the
    ''' display order.
    ''' </summary>
    Private Function GetSelectedIds() As List(Of Long)
        Dim ids As New List(Of Long)()
        For Each row As DataGridViewRow In _grid.SelectedRows
            If TypeOf row.DataBoundItem Is DownloadItem Then
                ids.Add(DirectCast(row.DataBoundItem, DownloadItem).Id)
            End If
        Next

        Return ids
    End Function

    ''' <summary>
    ''' Returns Nothing when no rows or several rows are selected, or when the single row is not
    ''' bound to a DownloadItem.
    ''' </summary>
    Private Function GetSingleSelectedItem() As DownloadItem
        If _grid.SelectedRows.Count <> 1 Then
            Return Nothing
        End If

        Return TryCast(_grid.SelectedRows(0).DataBoundItem, DownloadItem)
    End Function

    Private Sub OpenFolderClick(sender As Object, e As EventArgs)
        Dim item = GetSingleSelectedItem()
        If item Is Nothing Then
            MessageBox.Show(Me, "Select exactly one link to open its folder.", "Open Folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' If the file exists, Explorer opens its folder with the file highlighted. The path is
        ' wrapped in quotes so paths with spaces stay one argument. If the file is missing, the
        ' output folder is opened instead.
        If File.Exists(item.DestinationPath) Then
            System.Diagnostics.Process.Start("explorer.exe", "/select,""" & item.DestinationPath & """")
        ElseIf Directory.Exists(item.OutputFolder) Then
            System.Diagnostics.Process.Start("explorer.exe", item.OutputFolder)
        Else
            MessageBox.Show(Me, "Output folder does not exist.", "Open Folder", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' The sidebar highlight is updated first, even if the combo box has no items.
    ''' </summary>
    Private Sub ApplySidebarFilter(filter As String)
        UpdateSidebarSelection(filter)

        If _filterCombo.Items Is Nothing OrElse _filterCombo.Items.Count = 0 Then
            Return
        End If

        ' FindStringExact matches the whole item text and ignores case. For example, "completed"
        ' finds an item "Completed" at index 3 and selects it.
        Dim index = _filterCombo.FindStringExact(filter)
        If index >= 0 Then
            _filterCombo.SelectedIndex = index
            Return
        End If

        ' A name that is not in the list falls back to the first item rather than leaving the
        ' previous selection in place.
        _filterCombo.SelectedIndex = 0
    End Sub
#End Region

End Class
