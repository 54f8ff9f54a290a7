''' <summary>
''' Lists the forms, and the fields of the selected form, from StringsDB. Closing it clears
''' DecisionRibbon.CSIForms, so the next click opens a new window.
''' </summary>
Public Class ViewCsiFormsAndFields
    Inherits Form

    Private ReadOnly _forms As New ListBox() With {.Dock = DockStyle.Left, .Width = 260, .DisplayMember = "Caption"}
    Private ReadOnly _fields As New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}

    Public Sub New()
        Text = "Available Forms & Fields"
        Width = 720
        Height = 480
        _fields.Columns.Add("Caption", 220)
        _fields.Columns.Add("Name", 180)
        _fields.Columns.Add("Collection", 160)
        Controls.Add(_fields)
        ' The list box is added after the list view, so it is docked to the left first and the
        ' list view fills the rest.
        Controls.Add(_forms)
        ' Binds a copy of the forms sorted by caption, and the box shows each form's Caption.
        _forms.DataSource = StringsDB.Forms.OrderBy(Function(f) f.Caption).ToList()
        AddHandler _forms.SelectedIndexChanged, AddressOf ShowFields
        ' The handler is attached after binding, so this call fills the fields for the initial
        ' selection.
        ShowFields(Me, EventArgs.Empty)
    End Sub

    Private Sub ShowFields(sender As Object, e As EventArgs)
        _fields.Items.Clear()
        Dim form As FormDef = TryCast(_forms.SelectedItem, FormDef)
        If form Is Nothing Then Exit Sub
        ' Fields are matched to the form by Collection rather than by name, so forms that share a
        ' collection list the same fields.
        For Each field As FieldDef In StringsDB.Fields.Where(Function(f) f.Collection = form.Collection)
            _fields.Items.Add(New ListViewItem(New String() {field.Caption, field.Name, field.Collection}))
        Next
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        DecisionRibbon.CSIForms = Nothing
        MyBase.OnFormClosed(e)
    End Sub
End Class
