' A small stand-in for the DevExpress WinForms editors that the Servis forms use, built on plain
' Windows Forms controls. It is not DevExpress's code: it holds only the types and members that
' Servis.Designer.vb, DEVIR.Designer.vb and the program's code call, each doing what they ask.

Namespace DevExpress.Utils
Public Enum WordWrap
    [Default]
    Wrap
    NoWrap
End Enum

' Look of an editor. A font or colour that is set goes onto the control at once; a Windows
' Forms button wraps its text by itself, which is what WordWrap.Wrap asks.
Public Class AppearanceObject
    Private ReadOnly _owner As Control

    Friend Sub New(owner As Control)
        _owner = owner
    End Sub

    Public ReadOnly Property Options As New AppearanceOptions
    Public ReadOnly Property TextOptions As New TextOptions

    Public Property Font As Font
        Get
            Return _owner.Font
        End Get
        Set(value As Font)
            _owner.Font = value
        End Set
    End Property

    Public Property ForeColor As Color
        Get
            Return _owner.ForeColor
        End Get
        Set(value As Color)
            _owner.ForeColor = value
        End Set
    End Property
End Class

Public Class AppearanceOptions
    ''' <summary>
    ''' UseFont, UseForeColor and UseTextOptions are only stored here and nothing reads them,
    ''' whereas in DevExpress these flags decide whether the appearance's font, colour and text
    ''' options are applied.
    ''' </summary>
    Public Property UseFont As Boolean
    Public Property UseForeColor As Boolean
    Public Property UseTextOptions As Boolean
End Class

Public Class TextOptions
    Public Property WordWrap As WordWrap
End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
Public Enum ButtonPredefines
    Combo
End Enum

Public Enum TextEditStyles
    Standard
    DisableTextEditor
End Enum

' A button of an editor; the Windows Forms control underneath draws its own drop-down arrow.
Public Class EditorButton
    ''' <summary>
    ''' The kind is ignored and no Kind property is kept, unlike DevExpress, where the button keeps
    ''' its ButtonPredefines kind and draws its glyph from it.
    ''' </summary>
    Public Sub New(kind As ButtonPredefines)
    End Sub
End Class

Public Class CustomDisplayTextEventArgs
    Inherits EventArgs

    Public Sub New(value As Object, displayText As String)
        Me.Value = value
        Me.DisplayText = displayText
    End Sub

    Public ReadOnly Property Value As Object
    Public Property DisplayText As String
End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository
' The Properties object of an editor.
Public Class RepositoryItem
    Implements ISupportInitialize

    ''' <summary>
    ''' BeginInit and EndInit do nothing in this stub, while in DevExpress they hold back
    ''' property-change updates until EndInit.
    ''' </summary>
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
End Class

Public Class RepositoryItemButtonEdit
    Inherits RepositoryItem

    Public ReadOnly Property Buttons As New List(Of Controls.EditorButton)
End Class

Public Class RepositoryItemComboBox
    Inherits RepositoryItemButtonEdit
    Private ReadOnly _owner As ComboBox

    Friend Sub New(owner As ComboBox)
        _owner = owner
    End Sub

    Public ReadOnly Property Items As ComboBox.ObjectCollection
        Get
            Return _owner.Items
        End Get
    End Property

    Public Property TextEditStyle As Controls.TextEditStyles
        Get
            Return If(_owner.DropDownStyle = ComboBoxStyle.DropDownList, Controls.TextEditStyles.DisableTextEditor, Controls.TextEditStyles.Standard)
        End Get
        Set(value As Controls.TextEditStyles)
            _owner.DropDownStyle = If(value = Controls.TextEditStyles.DisableTextEditor, ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown)
        End Set
    End Property
End Class

Public Class RepositoryItemTextEdit
    Inherits RepositoryItem
    Private ReadOnly _owner As TextBox

    Friend Sub New(owner As TextBox)
        _owner = owner
    End Sub

    Public Property PasswordChar As Char
        Get
            Return _owner.PasswordChar
        End Get
        Set(value As Char)
            _owner.PasswordChar = value
        End Set
    End Property
End Class

Public Class RepositoryItemProgressBar
    Inherits RepositoryItem

    Public Property Minimum As Integer
    Public Property Maximum As Integer = 100
    Public Property [Step] As Integer = 10
    Public Property PercentView As Boolean
    Public Property ShowTitle As Boolean = True
End Class

Public Class RepositoryItemLookUpEditBase
    Inherits RepositoryItemButtonEdit
    Private _source As Object
    Private _value, _display As String
    Friend Changed As Action ' the owner refreshes its list

    Public Property DataSource As Object
        Get
            Return _source
        End Get
        Set(value As Object)
            _source = value : Changed?.Invoke()
        End Set
    End Property

    Public Property ValueMember As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value : Changed?.Invoke()
        End Set
    End Property

    Public Property DisplayMember As String
        Get
            Return _display
        End Get
        Set(value As String)
            _display = value : Changed?.Invoke()
        End Set
    End Property
End Class

Public Class RepositoryItemTreeListLookUpEdit
    Inherits RepositoryItemLookUpEditBase
    Private _tree As XtraTreeList.TreeList

    Public Property TreeList As XtraTreeList.TreeList
        Get
            Return _tree
        End Get
        Set(value As XtraTreeList.TreeList)
            If _tree IsNot Nothing Then _tree.Changed = Nothing
            _tree = value
            If value IsNot Nothing Then value.Changed = Sub() Changed?.Invoke()
            Changed?.Invoke()
        End Set
    End Property
End Class

Public Class RepositoryItemDateEdit
    Inherits RepositoryItemButtonEdit

    Public ReadOnly Property CalendarTimeProperties As New RepositoryItemButtonEdit
End Class

Public Class RepositoryItemCheckEdit
    Inherits RepositoryItem
    Private ReadOnly _owner As CheckBox

    Friend Sub New(owner As CheckBox)
        _owner = owner
        Appearance = New Utils.AppearanceObject(owner)
    End Sub

    Public ReadOnly Property Appearance As Utils.AppearanceObject

    Public Property Caption As String
        Get
            Return _owner.Text
        End Get
        Set(value As String)
            _owner.Text = value
        End Set
    End Property
End Class
End Namespace

Namespace DevExpress.XtraEditors
Public Class SimpleButton
    Inherits Button

    Public Sub New()
        Appearance = New Utils.AppearanceObject(Me)
    End Sub

    Public ReadOnly Property Appearance As Utils.AppearanceObject

    ' Mono's button leaves its caption out when no whole line of it fits the text area (the client
    ' area less 4 px a side); the editor draws its caption there all the same.
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim area = Rectangle.Inflate(ClientRectangle, -4, -4)
        Dim chars = 0, lines = 0
        Using format As New StringFormat(StringFormatFlags.LineLimit)
            e.Graphics.MeasureString(Text, Font, area.Size, format, chars, lines)
        End Using
        If lines > 0 Then Return
        Dim flags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.NoClipping
        If Enabled Then
            TextRenderer.DrawText(e.Graphics, Text, Font, area, ForeColor, flags)
        Else
            ControlPaint.DrawStringDisabled(e.Graphics, Text, Font, BackColor, area, flags)
        End If
    End Sub
End Class

Public Class TextEdit
    Inherits TextBox

    Public Sub New()
        Properties = New Repository.RepositoryItemTextEdit(Me)
    End Sub

    Public ReadOnly Property Properties As Repository.RepositoryItemTextEdit
End Class

' A combo box; EditValueChanged follows its text and selection.
Public Class ComboBoxEdit
    Inherits ComboBox
    Private _last As String = ""

    Public Event EditValueChanged As EventHandler

    Public Sub New()
        Properties = New Repository.RepositoryItemComboBox(Me)
    End Sub

    Public ReadOnly Property Properties As Repository.RepositoryItemComboBox

    Public Property EditValue As Object
        Get
            Return If(SelectedIndex >= 0, SelectedItem, If(Text = "", Nothing, Text))
        End Get
        Set(value As Object)
            Text = If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
        End Set
    End Property

    Public Overrides Property Text As String
        Get
            Return If(SelectedIndex >= 0 AndAlso DropDownStyle = ComboBoxStyle.DropDownList, GetItemText(SelectedItem), MyBase.Text)
        End Get
        Set(value As String)
            ' In DropDownList mode a text that matches no item clears the selection, so EditValue
            ' reads back as Nothing, whereas DevExpress's ComboBoxEdit keeps and shows an
            ' EditValue that is not among its Items.
            If DropDownStyle = ComboBoxStyle.DropDownList Then SelectedIndex = FindStringExact(If(value, "")) Else MyBase.Text = value
            Notify()
        End Set
    End Property

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        Notify()
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Notify()
    End Sub

    Private Sub Notify()
        If If(Text, "") = _last Then Return
        _last = If(Text, "")
        RaiseEvent EditValueChanged(Me, EventArgs.Empty)
    End Sub
End Class

' Paints a bar for Position within Minimum..Maximum and the text that CustomDisplayText gives.
Public Class ProgressBarControl
    Inherits Control
    Private _pos As Integer

    Public Event CustomDisplayText(sender As Object, e As Controls.CustomDisplayTextEventArgs)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public ReadOnly Property Properties As New Repository.RepositoryItemProgressBar

    Public Property Position As Integer
        Get
            Return Math.Max(Properties.Minimum, Math.Min(Properties.Maximum, _pos))
        End Get
        Set(value As Integer)
            _pos = value
            _pos = Position
            Invalidate()
        End Set
    End Property

    Public Sub PerformStep()
        Position += Properties.Step
    End Sub

    Public Sub Reset()
        Position = Properties.Minimum
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics, r = ClientRectangle, p = Properties, span = p.Maximum - p.Minimum
        Dim part = If(span > 0, (Position - p.Minimum) / span, 0.0)
        g.Clear(SystemColors.Window)
        If part > 0 Then g.FillRectangle(SystemBrushes.Highlight, 1, 1, CInt((r.Width - 2) * part), r.Height - 2)
        ControlPaint.DrawBorder(g, r, SystemColors.ControlDark, ButtonBorderStyle.Solid)
        If Not p.ShowTitle Then Return
        Dim args As New Controls.CustomDisplayTextEventArgs(Position, If(p.PercentView, CInt(part * 100) & "%", CStr(Position)))
        RaiseEvent CustomDisplayText(Me, args)
        TextRenderer.DrawText(g, args.DisplayText, Font, r, ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
End Class

' A drop-down list of the DataSource rows; EditValue is the ValueMember of the chosen row.
Public MustInherit Class LookUpEditBase
    Inherits ComboBox
    Private ReadOnly _props As Repository.RepositoryItemLookUpEditBase
    Private _value As Object

    Protected Sub New(props As Repository.RepositoryItemLookUpEditBase)
        _props = props
        DropDownStyle = ComboBoxStyle.DropDownList
        props.Changed = AddressOf RefreshList
    End Sub

    Public ReadOnly Property Properties As Repository.RepositoryItemLookUpEditBase
        Get
            Return _props
        End Get
    End Property

    ' Kept when no row matches; the row is chosen once a list with it arrives.
    Public Property EditValue As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            _value = value
            SelectValue()
        End Set
    End Property

    Private Class Item
        Public Value As Object, Text As String

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ' The rows in the order shown, each with its indent level.
    Protected Overridable Function Arrange(rows As List(Of DataRowView)) As List(Of KeyValuePair(Of DataRowView, Integer))
        Return rows.Select(Function(r) New KeyValuePair(Of DataRowView, Integer)(r, 0)).ToList()
    End Function

    Private Shared Function Field(r As DataRowView, name As String) As Object
        Return If(String.IsNullOrEmpty(name) OrElse Not r.Row.Table.Columns.Contains(name), r(0), r(name))
    End Function

    Friend Shared Function Key(o As Object) As String
        Return If(o Is Nothing OrElse IsDBNull(o), Nothing, Convert.ToString(o, CultureInfo.InvariantCulture))
    End Function

    Private Sub RefreshList()
        Dim view = If(TryCast(_props.DataSource, DataTable)?.DefaultView, TryCast(_props.DataSource, DataView))
        BeginUpdate()
        Items.Clear()
        If view IsNot Nothing AndAlso view.Table.Columns.Count > 0 Then
            For Each kv In Arrange(view.Cast(Of DataRowView)().ToList())
                Items.Add(New Item With {.Value = Field(kv.Key, _props.ValueMember), .Text = New String(" "c, 4 * kv.Value) & Key(Field(kv.Key, _props.DisplayMember))})
            Next
        End If
        EndUpdate()
        SelectValue()
    End Sub

    Private Sub SelectValue()
        Dim k = Key(_value), i = Items.Count - 1
        While i >= 0 AndAlso (k Is Nothing OrElse Key(DirectCast(Items(i), Item).Value) <> k)
            i -= 1
        End While
        SelectedIndex = i
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(e As EventArgs)
        If SelectedIndex >= 0 Then _value = DirectCast(SelectedItem, Item).Value
        MyBase.OnSelectedIndexChanged(e)
    End Sub
End Class

Public Class LookUpEdit
    Inherits LookUpEditBase

    Public Sub New()
        MyBase.New(New Repository.RepositoryItemLookUpEditBase())
    End Sub
End Class

' Shows the rows as a tree: each row under its parent (TreeList.ParentFieldName), indented.
Public Class TreeListLookUpEdit
    Inherits LookUpEditBase

    Public Sub New()
        MyBase.New(New Repository.RepositoryItemTreeListLookUpEdit())
        Properties.TreeList = New XtraTreeList.TreeList()
    End Sub

    Public Shadows ReadOnly Property Properties As Repository.RepositoryItemTreeListLookUpEdit
        Get
            Return DirectCast(MyBase.Properties, Repository.RepositoryItemTreeListLookUpEdit)
        End Get
    End Property

    Protected Overrides Function Arrange(rows As List(Of DataRowView)) As List(Of KeyValuePair(Of DataRowView, Integer))
        Dim t = Properties.TreeList, cols = rows.FirstOrDefault()?.Row.Table.Columns
        If t Is Nothing OrElse cols Is Nothing OrElse Not cols.Contains(If(t.KeyFieldName, "")) OrElse Not cols.Contains(If(t.ParentFieldName, "")) Then Return MyBase.Arrange(rows)
        Dim id = Function(r As DataRowView) Key(r(t.KeyFieldName))
        Dim up = Function(r As DataRowView) Key(r(t.ParentFieldName))
        Dim keys As New HashSet(Of String)(rows.Select(id).Where(Function(k) k IsNot Nothing))
        Dim children = rows.ToLookup(up)
        Dim result As New List(Of KeyValuePair(Of DataRowView, Integer)), seen As New HashSet(Of DataRowView)
        Dim walk As Action(Of DataRowView, Integer) = Nothing
        walk = Sub(r, depth)
                   If Not seen.Add(r) Then Return
                   result.Add(New KeyValuePair(Of DataRowView, Integer)(r, depth))
                   If id(r) IsNot Nothing Then children(id(r)).ToList().ForEach(Sub(c) walk(c, depth + 1))
               End Sub
        ' Roots have no parent among the rows; rows caught in a cycle come last, unindented.
        rows.Where(Function(r) up(r) Is Nothing OrElse Not keys.Contains(up(r))).ToList().ForEach(Sub(r) walk(r, 0))
        rows.ForEach(Sub(r) walk(r, 0))
        Return result
    End Function
End Class

' A date picker; EditValue is Nothing (shown blank) until a date is set or picked.
Public Class DateEdit
    Inherits DateTimePicker
    Private _value As Object

    Public Sub New()
        Format = DateTimePickerFormat.Custom
        CustomFormat = " "
    End Sub

    Public ReadOnly Property Properties As New Repository.RepositoryItemDateEdit

    Public Property EditValue As Object
        Get
            Return _value
        End Get
        Set(value As Object)
            If value Is Nothing OrElse IsDBNull(value) Then
                _value = Nothing
                Format = DateTimePickerFormat.Custom
            Else
                Me.Value = CDate(value)
                _value = Me.Value
                Format = DateTimePickerFormat.Short
            End If
        End Set
    End Property

    Protected Overrides Sub OnValueChanged(e As EventArgs)
        _value = Value
        Format = DateTimePickerFormat.Short
        MyBase.OnValueChanged(e)
    End Sub
End Class

' A check box; EditValue is its Checked state.
Public Class CheckEdit
    Inherits CheckBox

    Public Sub New()
        Properties = New Repository.RepositoryItemCheckEdit(Me)
    End Sub

    Public ReadOnly Property Properties As Repository.RepositoryItemCheckEdit

    Public Property EditValue As Object
        Get
            Return Checked
        End Get
        Set(value As Object)
            Checked = value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso CBool(value)
        End Set
    End Property
End Class
End Namespace

Namespace DevExpress.XtraTreeList
' Holds how a TreeListLookUpEdit arranges its rows; it is not shown by itself.
Public Class TreeList
    Inherits Control
    Implements ISupportInitialize
    Private _key, _parent As String
    Friend Changed As Action

    Public ReadOnly Property OptionsBehavior As New TreeListOptionsBehavior
    Public ReadOnly Property OptionsView As New TreeListOptionsView

    Public Property KeyFieldName As String
        Get
            Return _key
        End Get
        Set(value As String)
            _key = value : Changed?.Invoke()
        End Set
    End Property

    Public Property ParentFieldName As String
        Get
            Return _parent
        End Get
        Set(value As String)
            _parent = value : Changed?.Invoke()
        End Set
    End Property

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub
End Class

Public Class TreeListOptionsBehavior
    Public Property EnableFiltering As Boolean
End Class

Public Class TreeListOptionsView
    Public Property ShowIndentAsRowStyle As Boolean
End Class
End Namespace
