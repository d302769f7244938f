''' <summary>
''' Supplies the fixtures that both test classes share. Filled builds a set with known rows. Two
''' round-trip functions write a set out with a serializer and read it back as a new object.
''' AssertSameRows checks the result against Filled. A test passes Filled(), or a Copy of it,
''' through a round trip and into AssertSameRows. The checks look only at record number 1 of each
''' table, so they rely on rows keeping the numbers 0 and 1 that they got from the order in which
''' they were added.
''' </summary>
Friend Module Lending
    ' A set with two rows in each table, as the school fills it.
    Function Filled() As DataSet22
        Dim data As New DataSet22()
        ' Each table gives record numbers from its own counter, so the first row of every table is
        ' 0 and the second is 1.
        data.T_Alumnos.AddT_AlumnosRow("2026", "Ana Gómez", "RNE-1001", "Ciencias", "3", "A", "Secretaría", "2026-03-02")
        data.T_Alumnos.AddT_AlumnosRow("2026", "Luis Pérez", "RNE-1002", "Letras", "4", "B", "Secretaría", "2026-03-03")
        data.T_Inventario.AddT_InventarioRow("2026", "Álgebra", "Baldor", "Cultural", "12", "Matemática", "LIB-01", "Ciencias", "3", "A", "Biblioteca", "2026-03-01")
        data.T_Inventario.AddT_InventarioRow("2026", "Don Quijote", "Cervantes", "Austral", "8", "Literatura", "LIB-02", "Letras", "4", "B", "Biblioteca", "2026-03-01")
        data.T_Prestamos.AddT_PrestamosRow("2026", "Ana Gómez", "RNE-1001", "Ciencias", "3", "A", "LIB-01", "Álgebra", "Baldor", "Cultural", "Matemática", "Biblioteca", "2026-03-10")
        data.T_Prestamos.AddT_PrestamosRow("2026", "Luis Pérez", "RNE-1002", "Letras", "4", "B", "LIB-02", "Don Quijote", "Cervantes", "Austral", "Literatura", "Portería", "2026-03-11")
        data.T_Entregas.AddT_EntregasRow("2026", "Ana Gómez", "Ciencias", "3", "A", "RNE-1001", "LIB-01", "Álgebra", "Baldor", "Cultural", "Matemática", "Biblioteca", "2026-03-24")
        data.T_Entregas.AddT_EntregasRow("2026", "Luis Pérez", "Letras", "4", "B", "RNE-1002", "LIB-02", "Don Quijote", "Cervantes", "Austral", "Literatura", "Portería", "2026-03-25")
        Return data
    End Function

    Function ThroughXmlSerializer(data As DataSet22) As DataSet22
        ' The set is serialized to an in-memory string and read straight back, so the result is a
        ' new set built only from the XML text.
        Dim serializer As New XmlSerializer(GetType(DataSet22))
        Dim text As New StringWriter()
        serializer.Serialize(text, data)
        Return CType(serializer.Deserialize(New StringReader(text.ToString())), DataSet22)
    End Function

    Function ThroughBinaryFormatter(data As DataSet22) As DataSet22
        Dim formatter As New BinaryFormatter()
        Dim stream As New MemoryStream()
        formatter.Serialize(stream, data)
        ' Serialize leaves the position at the end of the stream, so without rewinding it
        ' Deserialize would find nothing to read.
        stream.Position = 0
        Return CType(formatter.Deserialize(stream), DataSet22)
    End Function

    ' Checks that a set read back holds the rows of Filled() in its typed tables.
    Sub AssertSameRows(copy As DataSet22)
        ' A count of 2 shows no row was lost or doubled. Each lookup uses the primary key of a
        ' different table, so a table whose key did not come back would give Nothing and fail on
        ' the member access.
        Assert.Equal(2, copy.T_Alumnos.Count)
        Assert.Equal("Luis Pérez", copy.T_Alumnos.FindByNo_Registro(1).Nombre_del_Alumno)
        Assert.Equal("Don Quijote", copy.T_Inventario.FindByNo_Registro(1).Nombre_del_Libro)
        Assert.Equal("Portería", copy.T_Prestamos.FindByNo_Prestamo(1).Entregado_por)
        Assert.Equal("2026-03-25", copy.T_Entregas.FindByNo_Entrega(1).Fecha_de_Entrega)
    End Sub
End Module

''' <summary>
''' Tests the typed data set as a caller uses it: record numbering, lookup by number, typed field
''' access, blank fields, row events, and copies made by serializers, Clone and Copy. Every test
''' except the event test starts from Lending.Filled, so the expected values are the ones added
''' there.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub Students_are_numbered_found_and_removed()
        Dim data = Filled()
        ' Numbers follow the order of the Add calls, starting at 0.
        Assert.Equal(0, data.T_Alumnos(0).No_Registro)
        Assert.Equal(1, data.T_Alumnos(1).No_Registro)

        Dim found = data.T_Alumnos.FindByNo_Registro(1)
        ' Same rather than Equal: the lookup returns the very row object held in the table, not a
        ' copy of it.
        Assert.Same(data.T_Alumnos(1), found)
        Assert.Equal({"2026", "Luis Pérez", "RNE-1002", "Letras", "4", "B", "Secretaría", "2026-03-03"},
                     {found.Anio_Electivo, found.Nombre_del_Alumno, found.RNE_del_Alumno, found.Modalidad, found.Curso, found.Seccion, found.Registrado_por, found.Fecha_de_Registro})

        ' After removal, a lookup by the old number gives Nothing rather than throwing.
        data.T_Alumnos.RemoveT_AlumnosRow(found)
        Assert.Equal(1, data.T_Alumnos.Count)
        Assert.Null(data.T_Alumnos.FindByNo_Registro(1))
    End Sub

    <Fact>
    Public Sub Inventory_books_are_found_with_their_fields()
        ' Row 1 is the second book, and the expected array follows the argument order of
        ' AddT_InventarioRow.
        Dim book = Filled().T_Inventario.FindByNo_Registro(1)
        Assert.Equal({"2026", "Don Quijote", "Cervantes", "Austral", "8", "Literatura", "LIB-02", "Letras", "4", "B", "Biblioteca", "2026-03-01"},
                     {book.Anio_Electivo, book.Nombre_del_Libro, book.Nombre_del_Autor, book.Editorial, book.Cantidad, book.Materia, book.Codigo_del_Libro, book.Modalidad, book.Curso, book.Seccion, book.Registrado_por, book.Fecha_de_Registro})
    End Sub

    <Fact>
    Public Sub Loans_are_found_with_their_fields()
        Dim loan = Filled().T_Prestamos.FindByNo_Prestamo(1)
        Assert.Equal({"2026", "Luis Pérez", "RNE-1002", "Letras", "4", "B", "LIB-02", "Don Quijote", "Cervantes", "Austral", "Literatura", "Portería", "2026-03-11"},
                     {loan.Anio_Electivo, loan.Nombre_del_Alumno, loan.RNE_del_Alumno, loan.Modalidad, loan.Curso, loan.Seccion, loan.Codigo_del_Libro, loan.Nombre_del_Libro, loan.Nombre_del_Autor, loan.Editorial, loan.Materia, loan.Entregado_por, loan.Fecha_de_Prestamo})
    End Sub

    <Fact>
    Public Sub Returns_are_found_with_their_fields()
        ' For returns, the Add call puts RNE_del_Alumno after Seccion, unlike loans, so the
        ' expected array lists the fields in that order.
        Dim giveBack = Filled().T_Entregas.FindByNo_Entrega(1)
        Assert.Equal({"2026", "Luis Pérez", "Letras", "4", "B", "RNE-1002", "LIB-02", "Don Quijote", "Cervantes", "Austral", "Literatura", "Portería", "2026-03-25"},
                     {giveBack.Anio_Electivo, giveBack.Nombre_del_Alumno, giveBack.Modalidad, giveBack.Curso, giveBack.Seccion, giveBack.RNE_del_Alumno, giveBack.Codigo_del_Libro, giveBack.Nombre_del_Libro, giveBack.Nombre_del_Autor, giveBack.Editorial, giveBack.Materia, giveBack.Recibido_por, giveBack.Fecha_de_Entrega})
    End Sub

    <Fact>
    Public Sub A_blank_field_reads_as_null_and_throws_naming_its_column()
        ' A field set to null makes its Is…Null check true. Reading the property then throws
        ' StrongTypingException instead of giving Nothing, and the message names both the column
        ' and the table in single quotes.
        Dim loan = Filled().T_Prestamos.FindByNo_Prestamo(0)
        Assert.False(loan.IsEntregado_porNull())
        loan.SetEntregado_porNull()
        Assert.True(loan.IsEntregado_porNull())
        Dim failure = Assert.Throws(Of StrongTypingException)(Function() loan.Entregado_por)
        Assert.Contains("'Entregado_por'", failure.Message)
        Assert.Contains("'T_Prestamos'", failure.Message)
    End Sub

    <Fact>
    Public Sub Row_events_fire_in_order_with_the_typed_row()
        Dim data As New DataSet22()
        Dim seen As New List(Of (Kind As String, Args As DataSet22.T_AlumnosRowChangeEvent))
        Dim table = data.T_Alumnos
        AddHandler table.T_AlumnosRowChanging, Sub(sender, e) seen.Add(("Changing", e))
        AddHandler table.T_AlumnosRowChanged, Sub(sender, e) seen.Add(("Changed", e))
        AddHandler table.T_AlumnosRowDeleting, Sub(sender, e) seen.Add(("Deleting", e))
        AddHandler table.T_AlumnosRowDeleted, Sub(sender, e) seen.Add(("Deleted", e))

        ' Adding fires Changing then Changed with action Add. Deleting the newly added row fires
        ' Deleting then Deleted with action Delete, so four events are expected in that order.
        Dim student = table.AddT_AlumnosRow("2026", "Ana Gómez", "RNE-1001", "Ciencias", "3", "A", "Secretaría", "2026-03-02")
        student.Delete()

        Assert.Equal({"Changing Add", "Changed Add", "Deleting Delete", "Deleted Delete"},
                     seen.Select(Function(fired) fired.Kind & " " & fired.Args.Action.ToString()))
        ' Every event argument carries the same typed row object that AddT_AlumnosRow returned.
        Assert.All(seen, Sub(fired) Assert.Same(student, fired.Args.Row))
    End Sub

    <Fact>
    Public Sub The_xml_serializer_gives_back_the_typed_rows()
        AssertSameRows(ThroughXmlSerializer(Filled()))
    End Sub

    <Fact>
    Public Sub The_binary_formatter_gives_back_the_typed_rows()
        AssertSameRows(ThroughBinaryFormatter(Filled()))
    End Sub

    <Fact>
    Public Sub Clone_keeps_the_schema_and_copy_the_rows()
        Dim data = Filled()
        ' ExcludeSchema is set before cloning so the test can check that Clone carries the mode
        ' over.
        data.SchemaSerializationMode = SchemaSerializationMode.ExcludeSchema

        ' IsType also checks that Clone returns the typed class rather than a plain DataSet. The
        ' clone has the four tables but no rows, while Copy below brings the rows too.
        Dim empty = Assert.IsType(Of DataSet22)(data.Clone())
        Assert.Equal(SchemaSerializationMode.ExcludeSchema, empty.SchemaSerializationMode)
        Assert.Equal(0, empty.T_Alumnos.Count)
        Assert.Equal(0, empty.T_Entregas.Count)
        Assert.Equal(0, empty.T_Inventario.Count)
        Assert.Equal(0, empty.T_Prestamos.Count)

        AssertSameRows(Assert.IsType(Of DataSet22)(data.Copy()))
    End Sub
End Class
