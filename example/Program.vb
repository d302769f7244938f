''' <summary>
''' Fills a new typed data set with sample school records and prints them back in two ways: first
''' through lookups by record number, then as XML of the whole set. Each table numbers its own rows
''' from 0 in the order they are added. The lookups below therefore depend on the order of the Add
''' calls.
''' </summary>
Module Program
    Sub Main()
        Dim data As New DataSet22()

        data.T_Alumnos.AddT_AlumnosRow("2026", "Ana Gómez", "RNE-1001", "Ciencias", "3", "A", "Secretaría", "2026-03-02")
        data.T_Alumnos.AddT_AlumnosRow("2026", "Luis Pérez", "RNE-1002", "Letras", "4", "B", "Secretaría", "2026-03-02")
        data.T_Inventario.AddT_InventarioRow("2026", "Álgebra", "Baldor", "Cultural", "12", "Matemática", "LIB-01", "Ciencias", "3", "A", "Biblioteca", "2026-03-01")
        data.T_Inventario.AddT_InventarioRow("2026", "Don Quijote", "Cervantes", "Austral", "8", "Literatura", "LIB-02", "Letras", "4", "B", "Biblioteca", "2026-03-01")
        data.T_Prestamos.AddT_PrestamosRow("2026", "Ana Gómez", "RNE-1001", "Ciencias", "3", "A", "LIB-01", "Álgebra", "Baldor", "Cultural", "Matemática", "Biblioteca", "2026-03-10")
        data.T_Entregas.AddT_EntregasRow("2026", "Ana Gómez", "Ciencias", "3", "A", "RNE-1001", "LIB-01", "Álgebra", "Baldor", "Cultural", "Matemática", "Biblioteca", "2026-03-24")

        ' The second student added has record number 1. A number that no row has gives Nothing,
        ' and the next line would then fail.
        Dim student = data.T_Alumnos.FindByNo_Registro(1)
        Console.WriteLine($"Student {student.No_Registro}: {student.Nombre_del_Alumno}, RNE {student.RNE_del_Alumno}, course {student.Curso}{student.Seccion}")
        ' Book 0 is the first inventory row, because students and books are numbered separately.
        Dim book = data.T_Inventario.FindByNo_Registro(0)
        Console.WriteLine($"Book {book.No_Registro}: {book.Nombre_del_Libro} by {book.Nombre_del_Autor}, code {book.Codigo_del_Libro}, {book.Cantidad} copies")
        Dim loan = data.T_Prestamos.FindByNo_Prestamo(0)
        Console.WriteLine($"Loan {loan.No_Prestamo}: {loan.Codigo_del_Libro} to {loan.Nombre_del_Alumno} by {loan.Entregado_por} on {loan.Fecha_de_Prestamo}")
        Dim giveBack = data.T_Entregas.FindByNo_Entrega(0)
        Console.WriteLine($"Return {giveBack.No_Entrega}: {giveBack.Codigo_del_Libro} from {giveBack.Nombre_del_Alumno} to {giveBack.Recibido_por} on {giveBack.Fecha_de_Entrega}")

        Console.WriteLine()
        ' With no write mode given, WriteXml writes the rows of every table without the schema.
        data.WriteXml(Console.Out)
        Console.WriteLine()
    End Sub
End Module
