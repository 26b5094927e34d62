' Builds a fixed-layout Revit dialog where the user picks a CAD file and one of its blocks, an MEP
' category, a family and a type, and enters an elevation and an X/Y offset in millimetres. The
' constructor lays out every control in code and fills the CAD file and category lists from
' RevitAPIUtils. It then wires change handlers so selections cascade: a new CAD file reloads the
' blocks, a new category reloads family names, and a new family name reloads its types. The
' Document passed in is kept for these lookups. Clicking the button sets DialogResult to OK and
' closes the form, and the caller reads the public read-only properties, which compute their
' values from the controls each time they are read.
Imports Autodesk.Revit.DB
Imports Color = System.Drawing.Color

Public Class FrmMepInsertFamily
    Inherits Form

    Private cmbCadFile As ComboBox
    Private cmbCadBlock As ComboBox

    Private cmbCategory As ComboBox    ' Revit family's category
    Private cmbFamilyName As ComboBox  ' Revit family's name
    Private cmbFamilyType As ComboBox  ' Revit family's type

    Private txtElevation As TextBox
    Private txtOffsetX As TextBox
    Private txtOffsetY As TextBox

    Private rdoNonHost As RadioButton
    Private rdoHostFace As RadioButton
    Private rdoHostLevel As RadioButton
    Private rdoHostRef As RadioButton

    Private btnExecute As Button

    ''' <summary>
    ''' Revit document supplied by the caller; the constructor and every Update method pass it to
    ''' RevitAPIUtils for their list lookups.
    ''' </summary>
    Private _doc As Document

    ''' <summary>
    ''' SelectedHostReference checks this field for Nothing as well as for no selection before
    ''' reading it.
    ''' </summary>
    Private cmbHostRefOrLevel As ComboBox


    '' Cho phép các biến bên ngoài truy cập
    Public ReadOnly Property CadFile As String
        Get
            ' The null-conditional together with If turns a missing selection into an empty
            ' string, so callers never get Nothing; the other name properties use the same
            ' pattern.
            Return If(cmbCadFile.SelectedItem?.ToString(), "")
        End Get
    End Property

    Public ReadOnly Property CadBlock As String
        Get
            Return If(cmbCadBlock.SelectedItem?.ToString(), "")
        End Get
    End Property

    Public ReadOnly Property Category As BuiltInCategory
        Get
            ' With no category selected the getter returns Nothing, which converts to the enum's
            ' default value of zero rather than to a separate no-selection marker.
            If cmbCategory.SelectedIndex < 0 Then Return Nothing
            ' SelectedValue is the BuiltInCategory half of each KeyValuePair, because the
            ' constructor sets ValueMember to Value.
            Return CType(cmbCategory.SelectedValue, BuiltInCategory)
        End Get
    End Property


    Public ReadOnly Property FamilyName As String
        Get
            Return If(cmbFamilyName.SelectedItem?.ToString(), "")
        End Get
    End Property

    Public ReadOnly Property FamilyType As String
        Get
            Return If(cmbFamilyType.SelectedItem?.ToString(), "")
        End Get
    End Property

    Public ReadOnly Property ElevationValue As Double

        Get
            Dim d As Double = 0

            ' TryParse uses the current culture and leaves d at zero on failure, so "abc" or an
            ' empty box gives 0 while "2700" gives 2700; the number is returned as typed, in the
            ' millimetres the label shows, with no unit conversion here.
            Double.TryParse(Me.txtElevation.Text, d)

            Return d

        End Get

    End Property

    Public ReadOnly Property OffsetX As Double
        Get
            Dim d As Double = 0
            ' Same rule as ElevationValue: text that cannot be parsed reads as 0.
            Double.TryParse(Me.txtOffsetX.Text, d)
            Return d
        End Get
    End Property

    Public ReadOnly Property OffsetY As Double
        Get
            Dim d As Double = 0
            Double.TryParse(Me.txtOffsetY.Text, d)
            Return d
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when no host option is checked, or when the form has no host
    ''' options.
    ''' </summary>
    Public ReadOnly Property HostMode As String
        Get
            ' The null-conditional treats an unassigned radio button as unchecked; the checks run
            ' in a fixed order, so the first checked option listed wins.
            If rdoNonHost?.Checked Then Return "NonHost"
            If rdoHostFace?.Checked Then Return "HostFace"
            If rdoHostLevel?.Checked Then Return "HostLevel"
            If rdoHostRef?.Checked Then Return "HostRef"
            Return ""
        End Get
    End Property

    Public Sub New(doc As Document)

        ''''''''''Thiết lập cơ bản + DPI scale
        Me.AutoScaleMode = AutoScaleMode.Dpi
        ' Layout numbers below are written at unit scale and multiplied by this factor; for
        ' example, at 1.5 the 520 by 540 form becomes 780 by 810 pixels and the 270-wide combos
        ' become 405.
        Dim dpiScale As Single = DpiUtil.GetDpiScale(Me)

        _doc = doc


        Me.DoubleBuffered = True
        Me.BackColor = System.Drawing.Color.FromArgb(243, 246, 249)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Size = New Size(520 * dpiScale, 540 * dpiScale)
        Me.Font = New Font("Segoe UI", 11)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        ' Manual start position is what makes the Location on the next line take effect.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(200 * dpiScale, 200 * dpiScale)


        '''''''' ========================
        '''''''' Code đông cứng UI
        '''''''' ========================


        ''Layout cơ sở
        Dim labelFont As New Font("Segoe UI", 11, FontStyle.Bold)
        Dim labelColor As Color = Color.FromArgb(50, 50, 60)

        ' labelX and comboX are the two column edges, and labelY is the running row top, advanced
        ' by gapY after each row.
        Dim labelX As Integer = 38
        Dim comboX As Integer = 140
        Dim labelY As Integer = 28
        Dim gapY As Integer = 42
        Dim comboWidth As Integer = 270

        '' ==== CadFile combo ====
        Dim lblCadFile As New Label With {
            .Text = "Cad File",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        ' Each label sits 3 units below its combo's top so the label text lines up with the combo
        ' text.
        Me.cmbCadFile = New ComboBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = comboWidth * dpiScale,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = Me.Font
        }

        ' Tracing labelY, the rows fall at CadFile 28, Block 70, first separator 112, Category
        ' 130, Family Name 172, Family Type 214, second separator 256, Elevation 280 and Offset
        ' 364.
        labelY += gapY

        '' ==== CadBlock combo ====
        Dim lblCadBlock As New Label With {
            .Text = "Block",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        Me.cmbCadBlock = New ComboBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = comboWidth * dpiScale,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = Me.Font
        }

        labelY += gapY

        ''####################================================
        '' ==== Line ====
        Dim lineSeparatorComboCategory As New Label With {
            .BorderStyle = BorderStyle.Fixed3D,
            .Location = New Point(labelX * dpiScale, labelY * dpiScale),
            .Size = New Size(400 * dpiScale, 2)
        }
        ' A separator row takes only 18 units of height instead of a full gapY.
        labelY += 18


        ''####################################################
        '' ==== Category combo ====
        Dim lblCategory As New Label With {
            .Text = "Category",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        Me.cmbCategory = New ComboBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = comboWidth * dpiScale,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = Me.Font
        }


        labelY += gapY

        '' ==== FamilyName combo ====
        Dim lblFamilyName As New Label With {
            .Text = "Family Name",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        Me.cmbFamilyName = New ComboBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = comboWidth * dpiScale,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = Me.Font
        }

        labelY += gapY

        '' ==== FamilyType combo ====
        Dim lblFamilyType As New Label With {
            .Text = "Family Type",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        Me.cmbFamilyType = New ComboBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = comboWidth * dpiScale,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = Me.Font
        }

        labelY += gapY

        '' ==== Line ====
        Dim lineSeparatorFamilyOffset As New Label With {
            .BorderStyle = BorderStyle.Fixed3D,
            .Location = New Point(labelX * dpiScale, labelY * dpiScale),
            .Size = New Size(400 * dpiScale, 2)
        }

        labelY += 24

        '''''######################################################
        ''' ==== Elevation label ====
        Dim lblElevation As New Label With {
            .Text = "Elevation" & vbCrLf & "(mm)",
            .Location = New Point(labelX * dpiScale, (labelY + 3) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        ''############################################################
        '' ==== Elevation textbox ====
        Me.txtElevation = New TextBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = 80 * dpiScale,
            .Text = "2700",
            .Font = Me.Font
        }


        ' The Elevation label spans two lines, so two gaps, 42 plus gapY, are left before the
        ' offset row.
        labelY += 42


        ''###########################################################
        labelY += gapY

        ''==== Offset label ====
        Dim lblOffset As New Label With {
            .Text = "Offset (mm)",
            .Location = New Point(labelX * dpiScale, (labelY + 7) * dpiScale),
            .Font = labelFont,
            .ForeColor = labelColor,
            .AutoSize = True
        }

        '' Ô Offset X
        Me.txtOffsetX = New TextBox With {
            .Location = New Point(comboX * dpiScale, labelY * dpiScale),
            .Width = 60 * dpiScale,
            .Text = "0",
            .Font = Me.Font
        }

        ' The X and Y captions sit just right of each 60-wide box, at comboX plus 65 and comboX
        ' plus 155.
        Dim lblXLabel As New Label With {
            .Text = "X",
            .Location = New Point((comboX + 65) * dpiScale, (labelY + 7) * dpiScale),
            .AutoSize = True,
            .Font = Me.Font
        }

        ' Ô Offset Y
        Me.txtOffsetY = New TextBox With {
            .Location = New Point((comboX + 90) * dpiScale, (labelY) * dpiScale),
            .Width = 60 * dpiScale,
            .Text = "0",
            .Font = Me.Font
        }

        Dim lblYLabel As New Label With {
            .Text = "Y",
            .Location = New Point((comboX + 155) * dpiScale, (labelY + 7) * dpiScale),
            .AutoSize = True,
            .Font = Me.Font
        }

        labelY += gapY

        '''''################################################################################
        ''' ==== Nút Điền lệnh ====
        Me.btnExecute = New Button With {
            .Text = "確定套用",
            .BackColor = Color.FromArgb(43, 98, 255),
            .ForeColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Location = New Point(Me.ClientSize.Width - 180 * dpiScale, Me.ClientSize.Height - 70 * dpiScale),
            .Size = New Size(140 * dpiScale, 44 * dpiScale),
            .Font = New Font("Segoe UI Semibold", 14)
        }

        ' The button is placed from the client area, 180 units from the right edge and 70 from the
        ' bottom, both scaled, not from labelY; a zero border completes the flat style.
        btnExecute.FlatAppearance.BorderSize = 0

        '' ==== Thêm Control ====
        Me.Controls.AddRange({
            lblCadFile, Me.cmbCadFile,
            lblCadBlock, Me.cmbCadBlock,
            lineSeparatorComboCategory,
            lblCategory, Me.cmbCategory,
            lblFamilyName, Me.cmbFamilyName,
            lblFamilyType, Me.cmbFamilyType,
            lineSeparatorFamilyOffset,
            lblElevation, Me.txtElevation,
            lblOffset, Me.txtOffsetX,
            lblXLabel, Me.txtOffsetY,
            lblYLabel, Me.btnExecute
         })

        ' DropDownHeight caps each open list at 160 scaled units, so longer lists scroll.
        Me.cmbCadFile.DropDownHeight = 160 * dpiScale
        Me.cmbCadBlock.DropDownHeight = 160 * dpiScale
        Me.cmbCategory.DropDownHeight = 160 * dpiScale
        Me.cmbFamilyName.DropDownHeight = 160 * dpiScale
        Me.cmbFamilyType.DropDownHeight = 160 * dpiScale
        Me.txtElevation.BorderStyle = BorderStyle.FixedSingle


        ''############ LOAD dữ liệu
        Me.cmbCadFile.Items.AddRange(RevitAPIUtils.GetCadFileNames(_doc))
        ' Handlers are attached only after loading, so selecting the first file here triggers
        ' nothing, which is why UpdateCadBlocks is called explicitly below.
        If cmbCadFile.Items.Count > 0 Then
            cmbCadFile.SelectedIndex = 0
        End If


        'Nạp dropdown Category
        cmbCategory.DisplayMember = "Key"
        cmbCategory.ValueMember = "Value"
        ' Each category is shown by its Revit label text from LabelUtils while its enum value is
        ' kept as the item value; binding a non-empty DataSource already selects the first item.
        cmbCategory.DataSource = RevitAPIUtils.GetMepBuiltInCategories().Select(Function(bic) New KeyValuePair(Of String, BuiltInCategory)(LabelUtils.GetLabelFor(bic), bic)).ToList()

        If cmbCategory.Items.Count > 0 Then cmbCategory.SelectedIndex = 0

        'Nạp dropdown FamilyName & FamilyType theo category
        UpdateCadBlocks()

        ' Fills the family names and, through UpdateFamilyNames, the family types for the
        ' initially selected category.
        UpdateFamilyNames()


        ''' Ép update family names, family types khi chọn category

        AddHandler cmbCadFile.SelectedIndexChanged,
          Sub()
              UpdateCadBlocks()
          End Sub

        ' From here on, a category change rebuilds both names and types, while a family change
        ' rebuilds only the types.
        AddHandler cmbCategory.SelectedIndexChanged,
          Sub()
              UpdateFamilyNames()
          End Sub


        AddHandler cmbFamilyName.SelectedIndexChanged,
          Sub()
              UpdateFamilyTypes()
          End Sub


        ' Setting DialogResult to OK before closing is what lets a ShowDialog caller tell a
        ' confirmed choice from a dismissed form.
        AddHandler btnExecute.Click,
          Sub()
              ''Gán mã lệnh điền xong thì đóng form.
              Me.DialogResult = DialogResult.OK
              Me.Close()
          End Sub

    End Sub

    Private Sub UpdateCadBlocks()
        ' Clearing first means an unnamed file or a file with no blocks leaves the block list
        ' empty instead of showing the previous file's blocks.
        cmbCadBlock.Items.Clear()
        Dim cadFilename As String = If(cmbCadFile.SelectedItem?.ToString(), "")

        If String.IsNullOrEmpty(cadFilename) Then Exit Sub

        'Gọi hàm lấy block list API từ cadFilename
        Dim blocks As String() = RevitAPIUtils.GetCadBlockNames(_doc, cadFilename)

        cmbCadBlock.Items.AddRange(blocks)

        ' The first block is preselected so CadBlock is non-empty whenever the file has any
        ' blocks.
        If cmbCadBlock.Items.Count > 0 Then cmbCadBlock.SelectedIndex = 0
    End Sub


    Private Sub UpdateFamilyNames()
        cmbFamilyName.Items.Clear() 'Xoá các item cũ trước khi nạp các item mới.
        If cmbCategory.SelectedIndex < 0 Then Exit Sub ''Không ghi gì cả.
        Dim cat As BuiltInCategory = CType(cmbCategory.SelectedValue, BuiltInCategory)
        'Gọi hàm lấy name list API từ category
        Dim list As List(Of String) = RevitAPIUtils.GetFamilyNamesByCategory(_doc, cat)
        cmbFamilyName.Items.AddRange(list.ToArray())
        ' Once the handler exists, setting SelectedIndex also runs UpdateFamilyTypes, so types may
        ' load here and again on the next line. The explicit call is what fills them during
        ' construction, before handlers are attached.
        If cmbFamilyName.Items.Count > 0 Then cmbFamilyName.SelectedIndex = 0 'Chọn index đầu tiên của family name

        UpdateFamilyTypes()
    End Sub

    Private Sub UpdateFamilyTypes()
        cmbFamilyType.Items.Clear()
        If cmbCategory.SelectedIndex < 0 Then Exit Sub
        Dim cat As BuiltInCategory = CType(cmbCategory.SelectedValue, BuiltInCategory)
        ' The selected family is read through the FamilyName property, so an empty family list
        ' gives an empty name and leaves the type list cleared.
        Dim fam As String = FamilyName
        If String.IsNullOrEmpty(fam) Then Exit Sub
        Dim list As List(Of String) = RevitAPIUtils.GetFamilyTypes(_doc, cat, fam)
        cmbFamilyType.Items.AddRange(list.ToArray())
        If cmbFamilyType.Items.Count > 0 Then cmbFamilyType.SelectedIndex = 0
    End Sub

    Public ReadOnly Property SelectedHostReference As Object
        Get
            ' Returns Nothing both when the combo does not exist and when nothing is selected.
            If cmbHostRefOrLevel Is Nothing OrElse cmbHostRefOrLevel.SelectedIndex < 0 Then Return Nothing
            ' The cast requires every item in the combo to be a HostRefComboItem.
            Dim item As HostRefComboItem = CType(cmbHostRefOrLevel.SelectedItem, HostRefComboItem)
            Return item.RefObj  ' Với HostRef truyền ElementId Face,
        End Get
    End Property


    ''' <summary>
    ''' Pairs a display string with an arbitrary reference object; because ToString returns Display,
    ''' that string is what the combo shows for the item.
    ''' </summary>
    Private Class HostRefComboItem    ' Cho Host Face or Host Level
        Public Property Display As String
        Public Property RefObj As Object
        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class
End Class
