''' <summary>
''' Tests the rules that the typed tables enforce, running the same checks on all four tables. Each
''' table's typed members are reached by name through CallByName. TableOf and AddBlankRow build
''' member names from the table name, such as NewT_AlumnosRow and AddT_AlumnosRow, so each
''' InlineData name must match a table property exactly. Other tests cover lookups of absent
''' numbers, the schema provider used by XmlSerializer, a set written without its schema, and the
''' removal of one table.
''' </summary>
Public Class RuleTests
    ''' <summary>
    ''' The namespace of the set's schema. The provider test counts the schemas held under it.
    ''' </summary>
    Private Const SchemaNamespace As String = "http://tempuri.org/DataSet22.xsd"

    ' A typed table of a new set, reached by its property, as a caller does.
    Private Shared Function TableOf(data As DataSet22, name As String) As Object
        Return CallByName(data, name, CallType.Get)
    End Function

    Private Shared Function AddBlankRow(table As Object, name As String) As Object
        ' The row goes in with no field set except the record number, which the table assigns
        ' itself.
        Dim row = CallByName(table, "New" & name & "Row", CallType.Method)
        CallByName(table, "Add" & name & "Row", CallType.Method, row)
        Return row
    End Function

    <Theory>
    <InlineData("T_Alumnos", "No_Registro")>
    <InlineData("T_Inventario", "No_Registro")>
    <InlineData("T_Prestamos", "No_Prestamo")>
    <InlineData("T_Entregas", "No_Entrega")>
    Public Sub Record_numbers_are_given_in_turn_fixed_and_unique(name As String, key As String)
        Dim table = TableOf(New DataSet22(), name)
        Dim first = AddBlankRow(table, name)
        Dim second = AddBlankRow(table, name)
        ' Two blank rows get 0 and 1, whichever table they are in.
        Assert.Equal(0, CallByName(first, key, CallType.Get))
        Assert.Equal(1, CallByName(second, key, CallType.Get))

        ' Once a row has been added, its record number is read-only.
        Assert.Throws(Of ReadOnlyException)(Sub() CallByName(second, key, CallType.Let, 7))

        ' A row not yet added still accepts a chosen number. Adding it with 1, which the second
        ' row already holds, breaks the key's uniqueness and throws ConstraintException.
        Dim taken = CallByName(table, "New" & name & "Row", CallType.Method)
        CallByName(taken, key, CallType.Let, 1)
        Assert.Throws(Of ConstraintException)(Sub() CallByName(table, "Add" & name & "Row", CallType.Method, taken))
    End Sub

    <Theory>
    <InlineData("T_Alumnos", "Nombre_del_Alumno")>
    <InlineData("T_Inventario", "Nombre_del_Libro")>
    <InlineData("T_Prestamos", "Entregado_por")>
    <InlineData("T_Entregas", "Recibido_por")>
    Public Sub Text_fields_hold_at_most_255_characters(name As String, field As String)
        Dim row = AddBlankRow(TableOf(New DataSet22(), name), name)
        ' Exactly 255 characters fit. Writing 256 to the same added row throws ArgumentException
        ' at the moment of the write.
        CallByName(row, field, CallType.Let, New String("x"c, 255))
        Assert.Equal(255, CStr(CallByName(row, field, CallType.Get)).Length)
        Assert.Throws(Of ArgumentException)(Sub() CallByName(row, field, CallType.Let, New String("x"c, 256)))
    End Sub

    <Fact>
    Public Sub Finding_a_number_that_no_row_has_gives_nothing()
        Dim data = Filled()
        ' Numbers past the last row, negative numbers and distant numbers all give Nothing, not an
        ' exception.
        Assert.Null(data.T_Alumnos.FindByNo_Registro(2))
        Assert.Null(data.T_Inventario.FindByNo_Registro(-1))
        Assert.Null(data.T_Prestamos.FindByNo_Prestamo(2))
        Assert.Null(data.T_Entregas.FindByNo_Entrega(99))
    End Sub

    ' The schema provider is found and called as the XmlSerializer does it, by the type's attribute.
    <Theory>
    <InlineData(GetType(DataSet22))>
    <InlineData(GetType(DataSet22.T_AlumnosDataTable))>
    <InlineData(GetType(DataSet22.T_InventarioDataTable))>
    <InlineData(GetType(DataSet22.T_PrestamosDataTable))>
    <InlineData(GetType(DataSet22.T_EntregasDataTable))>
    Public Sub The_schema_provider_adds_the_data_set_schema_once(type As Type)
        ' The attribute names a shared method that takes an XmlSchemaSet, adds the set's schema to
        ' it and returns a complex type.
        Dim provider = CType(Attribute.GetCustomAttribute(type, GetType(XmlSchemaProviderAttribute)), XmlSchemaProviderAttribute)
        Dim schemas As New XmlSchemaSet()
        Dim complexType As XmlSchemaComplexType = Nothing
        ' The provider is called twice with the same XmlSchemaSet, and the count under the
        ' namespace must stay at 1. A second call therefore must not add a duplicate schema.
        For time = 1 To 2
            complexType = CType(type.GetMethod(provider.MethodName).Invoke(Nothing, {schemas}), XmlSchemaComplexType)
            Assert.Equal(1, schemas.Schemas(SchemaNamespace).Count)
        Next
        ' A table type marks its complex type with a tableTypeName attribute fixed to its class
        ' name. The set type has no such attribute, so the test expects an empty list for it.
        Dim tableTypeNames = complexType.Attributes.OfType(Of XmlSchemaAttribute)().
            Where(Function(attribute) attribute.Name = "tableTypeName").Select(Function(attribute) attribute.FixedValue)
        Assert.Equal(If(type Is GetType(DataSet22), {}, {type.Name}), tableTypeNames)
    End Sub

    <Fact>
    Public Sub A_set_written_without_its_schema_is_read_back()
        Dim data = Filled()
        ' With ExcludeSchema the output carries no schema, so reading it back depends on the typed
        ' class rebuilding its own tables.
        data.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema
        AssertSameRows(ThroughXmlSerializer(data))
        AssertSameRows(ThroughBinaryFormatter(data))
    End Sub

    <Fact>
    Public Sub Removing_a_table_clears_only_its_typed_property()
        Dim data = Filled()
        ' Removing a table from Tables sets only the matching typed property to Nothing. The other
        ' properties still reach their tables and rows.
        data.Tables.Remove("T_Prestamos")
        Assert.Null(data.T_Prestamos)
        Assert.Equal(2, data.T_Alumnos.Count)
        Assert.Equal(2, data.T_Inventario.Count)
        Assert.Equal(2, data.T_Entregas.Count)
    End Sub
End Class
