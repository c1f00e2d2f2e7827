Imports System.Xml

Namespace XMLStructure
''' <summary>
''' A theme: a named set of fields (one row of FieldTable per field) that graph objects carry values
''' for.
''' </summary>
Public Class TORTERIOTheme

    ''' <summary>
    ''' The columns of FieldTable; each value is the column's ordinal. All columns hold text but
    ''' ReadOnlyF, which holds a Boolean.
    ''' </summary>
    Public Enum ThemeFieldCols As Integer
        Name = 0
        Type = 1
        TypeInt = 2
        CreateUser = 3
        CreateTime = 4
        StdValue = 5
        ReadOnlyF = 6
    End Enum

    Private pThemeName As String

    Public Sub New(ByVal themeName As String)
        pThemeName = themeName
        '+++ field table, columns in the order of ThemeFieldCols
        FieldTable = New DataTable("Fields")
        FieldTable.Columns.Add(ThemeFieldCols.Name.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.Type.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.TypeInt.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.CreateUser.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.CreateTime.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.StdValue.ToString, GetType(String))
        FieldTable.Columns.Add(ThemeFieldCols.ReadOnlyF.ToString, GetType(Boolean))
    End Sub

    Public ReadOnly Property ThemeName As String
        Get
            Return pThemeName
        End Get
    End Property

    ''' <summary>
    ''' The fields of the theme. NewRow gives a row to fill and pass to AddField.
    ''' </summary>
    Public ReadOnly Property FieldTable As DataTable

    ''' <summary>
    ''' The row of the field with that name (case ignored), Nothing when the theme has no such field.
    ''' </summary>
    Public Function GetField(ByVal fieldName As String) As DataRow
        Dim ReturnValue As DataRow = Nothing
        For Each FieldRow As DataRow In FieldTable.Rows
            If String.Equals(CStr(FieldRow(ThemeFieldCols.Name)), fieldName, StringComparison.OrdinalIgnoreCase) Then
                ReturnValue = FieldRow
                Exit For
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds a row made with FieldTable.NewRow.
    ''' </summary>
    Public Sub AddField(ByVal fieldRow As DataRow)
        FieldTable.Rows.Add(fieldRow)
    End Sub

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("Theme")
        XMLWriteTools.WriteText(w, "Name", ThemeName)
        For Each FieldRow As DataRow In FieldTable.Rows
            w.WriteStartElement("Field")
            For Each Col As DataColumn In FieldTable.Columns
                If FieldRow.IsNull(Col) Then
                ElseIf Col.DataType Is GetType(Boolean) Then
                    XMLWriteTools.WriteFlag(w, Col.ColumnName, CBool(FieldRow(Col)))
                Else
                    XMLWriteTools.WriteText(w, Col.ColumnName, CStr(FieldRow(Col)))
                End If
            Next
            w.WriteEndElement()
        Next
        w.WriteEndElement()
    End Sub

End Class

''' <summary>
''' The themes of an XMLDoc by name, in the order they were added. Item gives Nothing for a missing
''' name; Add takes the theme first, then its key, and replaces a theme stored under that key.
''' </summary>
Public Class TORTERIOThemeList

    Private pThemes As New Dictionary(Of String, TORTERIOTheme)
    Private pKeys As New List(Of String)

    Public ReadOnly Property Count As Integer
        Get
            Return pKeys.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal key As String) As TORTERIOTheme
        Get
            Dim ReturnValue As TORTERIOTheme = Nothing
            If key Is Nothing Then key = ""
            pThemes.TryGetValue(key, ReturnValue)
            Return ReturnValue
        End Get
    End Property

    Public Sub Add(ByVal theme As TORTERIOTheme, ByVal key As String)
        If key Is Nothing Then key = ""
        If Not pThemes.ContainsKey(key) Then pKeys.Add(key)
        pThemes(key) = theme
    End Sub

    Friend Sub WriteXml(ByVal w As XmlWriter)
        w.WriteStartElement("Themes")
        For Each Key As String In pKeys
            If pThemes(Key) IsNot Nothing Then pThemes(Key).WriteXml(w)
        Next
        w.WriteEndElement()
    End Sub

End Class
End Namespace
