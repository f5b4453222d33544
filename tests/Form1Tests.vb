Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Npgsql

''' <summary>
''' Drives Form1 as the program joins it, against the PostgreSQL database that App.config names
''' and the schema in src/schema.sql; each test puts in its own rows.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' Tests that run Form1 end to end against the PostgreSQL database and read back the XML it
    ''' writes. Each test object makes its own temporary folder and shows its own form, and Dispose
    ''' removes both. Ejecutar runs seed and check SQL directly, and PonerEmpresa and PonerRecibo
    ''' build rows with it. PulsarGenerar fills the form's fields and clicks Generar inside
    ''' Respondiendo, where a timer records and closes every message box into mensajes. The tests
    ''' then compare mensajes and the parsed pain.008 document with values traced from the seeded
    ''' rows.
    ''' </summary>
    Private Shared ReadOnly ns As XNamespace = "urn:iso:std:iso:20022:tech:xsd:pain.008.001.02"
    Private ReadOnly fechaCobro As New Date(2031, 3, 14)
    ''' <summary>
    ''' A fresh GUID folder per test object keeps the remesa files of separate tests from meeting.
    ''' </summary>
    Private ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Private ReadOnly form As New Generar.Form1()
    Private ReadOnly mensajes As New List(Of String)

    Public Sub New()
        Directory.CreateDirectory(carpeta)
        ' Loads oradb before anything else, because Ejecutar and the form's queries both connect
        ' with it.
        Generar.leer_config()
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
        Directory.Delete(carpeta, True)
    End Sub

    Private Function Ejecutar(sql As String, ParamArray valores() As Object) As Object
        Using conexion As New NpgsqlConnection(Generar.oradb)
            conexion.Open()
            Using cmd As New NpgsqlCommand(sql, conexion)
                For Each valor In valores
                    ' The parameters have no names, so they fill $1, $2… in order, and Nothing
                    ' becomes DBNull so a column can be seeded as NULL.
                    cmd.Parameters.Add(New NpgsqlParameter() With {.Value = If(valor, DBNull.Value)})
                Next
                ' Returns the first column of the first row, which the tests use only for the
                ' count query.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Company 71 with its bank account and subscribers 7101 (Ñ, accented capitals, &amp;) and 7102.</summary>
    Private Sub PonerEmpresa()
        ' Deletes before inserting, so every test starts from the same rows whatever an earlier
        ' run left behind.
        Ejecutar("DELETE FROM RECIBOS WHERE CODEMPRESA = 71")
        Ejecutar("DELETE FROM ABONADOS WHERE CODIGO IN (7101, 7102)")
        Ejecutar("DELETE FROM EMPRESAS WHERE CODEMPRESA = 71")
        Ejecutar("DELETE FROM CUENTASBANCARIAS WHERE BANCOID = 7100")
        Ejecutar("INSERT INTO CUENTASBANCARIAS VALUES ($1, $2, $3, $4, $5, $6, $7)", 7100, "ES", 91, 49, 1234, 56, 1234567890L)
        Ejecutar("INSERT INTO EMPRESAS VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11)",
                 71, 1, "PEÑA & ÁGUILA", "B12345678", "C/ MAYOR 1", "MADRID", "28001", "BSCHESMMXXX", 7100, 1, "PA")
        Ejecutar("INSERT INTO ABONADOS VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15)",
                 7101, 1, "JOSÉ", "NÚÑEZ & GIL", "C/ SOL 2", "28002", "MÓSTOLES", "12345678Z", 21, 2100, 1, 2, 987654321, "M1", Nothing)
        Ejecutar("INSERT INTO ABONADOS VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15)",
                 7102, 1, "ANA", "LOPEZ", "C/ LUNA 3", "28003", "GETAFE", "87654321X", 30, 30, 40, 5, 111, "M2", Nothing)
    End Sub

    Private Sub PonerRecibo(numero As String, abonado As Integer, fecha As Date, importe As Decimal?, descripcion As String)
        Ejecutar("INSERT INTO RECIBOS VALUES ($1, $2, $3, $4, $5, $6, $7)", numero, 71, 1, abonado, fecha, importe, descripcion)
    End Sub

    ''' <summary>
    ''' Runs accion while a timer answers every other open window with responder; a message box
    ''' is noted (Mono keeps its text in msgbox_text) and closed.
    ''' </summary>
    Private Sub Respondiendo(accion As Action, Optional responder As Action(Of Form) = Nothing)
        ' A Windows Forms timer ticks through the message loop, which keeps running while a modal
        ' message box blocks PerformClick, so it can close that box.
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                ' ToList takes a snapshot first, because closing a window changes
                ' Application.OpenForms during the loop.
                For Each ventana In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                    If responder IsNot Nothing Then
                        responder(ventana)
                    Else
                        mensajes.Add(ventana.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(ventana))
                        ventana.Close()
                    End If
                Next
            End Sub
        timer.Start()
        Try
            accion()
        Finally
            ' Disposing in Finally stops the timer, so it cannot close windows during later steps
            ' or tests.
            timer.Dispose()
        End Try
    End Sub

    Private Function PulsarGenerar(codigo As String, fecha As Date) As String
        form.codigo_empresa.Text = codigo
        form.DateTimePicker1.Value = fecha
        form.nombre_fichero.Text = "remesa" & codigo
        form.ruta.Text = carpeta
        Respondiendo(AddressOf form.btn_Generar.PerformClick)
        ' Only builds the expected path; whether the file exists is for the caller to check.
        Return Path.Combine(carpeta, "remesa" & codigo & ".xml")
    End Function

    <Fact>
    Public Sub Generar_WritesTheDaysReceipts()
        PonerEmpresa()
        PonerRecibo("AB0001", 7101, fechaCobro, 1234.5D, "CUOTA MARZO")
        PonerRecibo("AB0002", 7102, fechaCobro, 0.75D, Nothing)
        PonerRecibo("AB0003", 7102, fechaCobro.AddDays(1), 9.99D, "OTRO DIA")

        Dim conexiones = "SELECT count(*) FROM pg_stat_activity WHERE datname = current_database()"
        ' Counts the server's sessions before the run, so the later count shows whether Generar
        ' left any open.
        Dim abiertas = Ejecutar(conexiones)
        Dim doc = XDocument.Load(PulsarGenerar("71", fechaCobro))

        Assert.Equal({"Fichero Creado"}, mensajes)
        ' Each query gives its connection back, so the run leaves none open.
        Assert.Equal(abiertas, Ejecutar(conexiones))
        ' The id ends with the collection date 2031-03-14 written as 20310314.
        Assert.Equal("PRE017120310314", doc.Descendants(ns + "MsgId").Single().Value)
        Assert.Equal("2", doc.Descendants(ns + "NbOfTxs").Single().Value)
        ' 1234.50 + 0.75 = 1235.25; AB0003 falls a day later and is left out, which also makes
        ' NbOfTxs 2.
        Assert.Equal("1235.25", doc.Descendants(ns + "CtrlSum").Single().Value)
        ' The account parts are padded to fixed widths: ES, 91, 49→0049, 1234, 56, 1234567890,
        ' which joins to ES9100491234561234567890.
        Assert.Equal("ES9100491234561234567890", doc.Descendants(ns + "CdtrAcct").Descendants(ns + "IBAN").Single().Value)
        Assert.Equal("BSCHESMMXXX", doc.Descendants(ns + "BIC").Single().Value)
        Dim transacciones = doc.Descendants(ns + "DrctDbtTxInf").Select(
            Function(t) String.Join("|", t.Element(ns + "InstdAmt").Value, t.Descendants(ns + "IBAN").Single().Value,
                                    t.Descendants(ns + "MndtId").Single().Value, t.Element(ns + "Dbtr").Element(ns + "Nm").Value))
        ' The debtor IBAN is built the same way (21, 2100, 0001, 02, 0987654321). The mandate id
        ' is PA, then the subscriber code padded to ten digits, then 23 spaces. The name is
        ' surname,name with the accents stripped.
        Assert.Equal({"1234.50|ES2121000001020987654321|PA0000007101" & Space(23) & "|NUNEZ & GIL,JOSE",
                      "0.75|ES3000300040050000000111|PA0000007102" & Space(23) & "|LOPEZ,ANA"}, transacciones)
    End Sub

    <Fact>
    Public Sub Generar_ErrorPaths()
        ' An empty company code stops before any query and writes nothing.
        Dim fichero = PulsarGenerar("", fechaCobro)
        Assert.Equal({"EL CAMPO NO PUEDE ESTAR VACIO"}, mensajes)
        Assert.False(File.Exists(fichero))

        ' A receipt with no amount is written as 0.00, as NbOfTxs and CtrlSum count it.
        PonerEmpresa()
        PonerRecibo("AB0001", 7101, fechaCobro, Nothing, "SIN IMPORTE")
        PonerRecibo("AB0002", 7102, fechaCobro, 2.5D, "CUOTA")
        mensajes.Clear()
        Dim doc = XDocument.Load(PulsarGenerar("71", fechaCobro))
        Assert.Equal({"Fichero Creado"}, mensajes)
        Assert.Equal({"0.00", "2.50"}, doc.Descendants(ns + "InstdAmt").Select(Function(i) i.Value))

        ' Then a date with no receipts: Suma shows ERROR and the header counts none of the last run's.
        mensajes.Clear()
        fichero = PulsarGenerar("71", fechaCobro.AddDays(7))
        doc = XDocument.Load(fichero)
        ' The file is deleted because the final step uses the same company and date, and so the
        ' same remesa71.xml name, and asserts that no file appears.
        File.Delete(fichero)
        Assert.Equal({"ERROR", "Fichero Creado"}, mensajes)
        Assert.Equal({"0", "0.00"}, {doc.Descendants(ns + "NbOfTxs").Single().Value, doc.Descendants(ns + "CtrlSum").Single().Value})
        Assert.Empty(doc.Descendants(ns + "DrctDbtTxInf"))

        ' Then a company that is not in EMPRESAS, and one whose bank account lacks a part: no file
        ' is written with the last run's company or account.
        Ejecutar("DELETE FROM EMPRESAS WHERE CODEMPRESA = 72")
        mensajes.Clear()
        ' Company 72 has no EMPRESAS row, so this step expects one message for the empty lookup
        ' and then one for the error.
        Assert.False(File.Exists(PulsarGenerar("72", fechaCobro)))
        Assert.Equal({"NO HAY REGISTROS DISPONIBLES", "ERROR"}, mensajes)
        ' Removing CUENTA leaves the account incomplete. The date has no receipts, so the error
        ' can only come from the account.
        Ejecutar("UPDATE CUENTASBANCARIAS SET CUENTA = NULL WHERE BANCOID = 7100")
        mensajes.Clear()
        Assert.False(File.Exists(PulsarGenerar("71", fechaCobro.AddDays(7))))
        Assert.Equal({"ERROR"}, mensajes)
    End Sub

    <Fact>
    Public Sub CodigoEmpresa_TakesOnlyDigitsAndControlKeys()
        Dim pulsar = Function(tecla As Char)
                         Dim e As New KeyPressEventArgs(tecla)
                         ' OnKeyPress is protected, so it is invoked through reflection to raise
                         ' KeyPress on the text box. Handled = True means the key is rejected.
                         GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form.codigo_empresa, {e})
                         Return e.Handled
                     End Function
        Assert.True(pulsar("a"c))
        Assert.False(pulsar("5"c))
        ' ChrW(8) is backspace, a control key, so it must pass through like a digit.
        Assert.False(pulsar(ChrW(8)))
        Assert.Equal(2, form.codigo_empresa.MaxLength)
    End Sub

    <Fact>
    Public Sub Browse_PutsTheChosenFolderIntoRuta()
        Respondiendo(AddressOf form.BrowseButton.PerformClick,
                     Sub(dialogo)
                         Dim arbol = dialogo.Controls.OfType(Of TreeView)().Single()
                         ' The first node of the folder tree is chosen, and the assertion expects
                         ' the Desktop folder to be the path it gives.
                         arbol.SelectedNode = arbol.Nodes(0)
                         dialogo.AcceptButton.PerformClick()
                     End Sub)
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), form.ruta.Text)
    End Sub

    <Fact>
    Public Sub CambiarChar_MapsAsTheWritersDo()
        ' Ñ becomes N, º becomes a space, ª becomes a dot, and the accented vowels lose their
        ' accents.
        Assert.Equal("PENA N 1 3. AEIOU", form.Cambiar_char("PEÑA Nº1 3ª ÁÉÍÓÚ"))
    End Sub

End Class
