Imports System.Xml.Linq

''' <summary>
''' The forms and fields list that ships inside the add-in (StringsDB.xml): each form and field
''' with its caption, name and collection.
''' </summary>
Public Class StringsDB
    Public Shared Property Forms As List(Of FormDef)
    Public Shared Property Fields As List(Of FieldDef)

    Public Shared Sub Load()
        Dim doc As XDocument
        Using stream = GetType(StringsDB).Assembly.GetManifestResourceStream("ExceleratorAddIn.StringsDB.xml")
            doc = XDocument.Load(stream)
        End Using
        Forms = doc.Root.Elements("Form").Select(Function(f) New FormDef With {.Caption = f.@Caption, .Name = f.@Name, .Collection = f.@Collection}).ToList()
        Fields = doc.Root.Elements("Field").Select(Function(f) New FieldDef With {.Caption = f.@Caption, .Name = f.@Name, .Collection = f.@Collection}).ToList()
    End Sub
End Class
