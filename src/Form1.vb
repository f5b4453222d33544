' Builds an ISO 20022 pain.008.001.02 (SEPA direct debit) XML file for one company's receipts on
' the date chosen in DateTimePicker1, reading company, bank account and receipt rows from Oracle.
' The Generate handler drives it. It loads the company (Consultar_Persona) and its remittance
' account (Consultar_Banco), totals the receipts (Suma), writes the headers (Cabecera), then
' writes one transaction block per receipt (Recibos calling Recibos_Bucle) and closes the
' document. The stages pass data only through the form's fields, so each one relies on the earlier
' ones having filled them. The text stream in archivo stays open from Cabecera until the handler
' closes it.
Imports System.Data
Imports System.Text
Imports System.Security.Cryptography
Imports Oracle.DataAccess.Client

Public Class Form1

    ''' <summary>
    ''' Company code as read back from EMPRESAS. It is written with two digits into MsgId, InstrId
    ''' and EndToEndId, so 5 becomes "05".
    ''' </summary>
    Public codemp As Integer = 0
    Public nombre As String = ""
    Public nif As String = ""
    Public direccion As String = ""
    Public poblacion As String = ""
    Public codPostal As String = ""
    ''' <summary>
    ''' Collection date as yyyyMMdd, appended to MsgId.
    ''' </summary>
    Private fechasolo As String = ""
    ''' <summary>
    ''' Collection date as ddMMyyyy. Suma and Recibos compare it with TO_CHAR(FECHA,'DDMMYYYY'), so
    ''' this format and the SQL mask must stay in step.
    ''' </summary>
    Private fechasolo_normal As String = ""
    Public fecha_sin_hora As String = ""
    Public swift As String = ""
    Public codpais As String = ""
    ''' <summary>
    ''' Creditor account parts. Cabecera joins them in this order: codpais, codcontrol, codbanco,
    ''' codagencia, dc, cuenta. At the padded widths 2+2+4+4+2+10 this gives 24 characters when
    ''' codpais has two letters.
    ''' </summary>
    Public codcontrol As String = ""
    Public codbanco As String = ""
    Public codagencia As String = ""
    Public dc As String = ""
    Public cuenta As String = ""
    ''' <summary>
    ''' Debtor account parts, overwritten for each receipt row by Recibos and read by Recibos_Bucle.
    ''' </summary>
    Public codcontrol1 As String = ""
    Public codbanco1 As String = ""
    Public codagencia1 As String = ""
    Public dc1 As String = ""
    Public cuenta1 As String = ""
    ''' <summary>
    ''' Receipt count from Suma, written as NbOfTxs.
    ''' </summary>
    Public contar As Integer = 0
    ''' <summary>
    ''' Total amount from Suma, written as CtrlSum; set to 0 when the query fails.
    ''' </summary>
    Public suma_total As Double
    Public importe_rec As Double
    ''' <summary>
    ''' The fields below hold the current receipt row. Each is reassigned before every call to
    ''' Recibos_Bucle, with a null column turned into a single space.
    ''' </summary>
    Public numero_rec As String = ""
    Public cod_usr As String = ""
    Public nombre_usr As String = ""
    Public apellidos_usr As String = ""
    Public dni_usr As String = ""
    Public mandato As String = ""
    Public fecha_firma As String = ""
    Public direccion_usr As String = ""
    Public cod_postal_usr As String = ""
    Public poblacion_usr As String = ""
    Public desc_recibo As String = ""
    ''' <summary>
    ''' Late-bound FileSystemObject and its TextStream. Cabecera creates archivo, Recibos_Bucle and
    ''' the handler write to it, and the handler closes it.
    ''' </summary>
    Public obj
    Public archivo
    Public x As Integer = 0
    ''' <summary>
    ''' Creation time for CreDtTm, taken when the button is pressed.
    ''' </summary>
    Public fecha_actual As String
    Public fecha_cobro As String
    ''' <summary>
    ''' Three-digit suffix from EMPRESAS. It forms the creditor identifier "ES80" + suffix + NIF.
    ''' </summary>
    Public sufijo_emp As String
    ''' <summary>
    ''' Prefix of every mandate identifier built in Recibos_Bucle.
    ''' </summary>
    Public letras_emp As String
    ''' <summary>
    ''' Puts the chosen folder into ruta, which Cabecera uses as the output folder. Cancelling the
    ''' dialog leaves ruta unchanged.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Dim dialog = New FolderBrowserDialog()
        dialog.ShowNewFolderButton = True
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ruta.Text = dialog.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' Lets through only digits and control keys such as Backspace, and caps the company code at
    ''' two characters.
    ''' </summary>
    Private Sub codigo_empresa_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles codigo_empresa.KeyPress

        If Char.IsDigit(e.KeyChar) Then
            'Si es un digito termina la ejecución
            e.Handled = False
        ElseIf Char.IsControl(e.KeyChar) Then
            'Si es una tecla de control termina la ejecución
            e.Handled = False
        Else
            'Caso contario anula la entrada
            e.Handled = True
        End If
        'limite de caracteres
        codigo_empresa.MaxLength = 2
    End Sub
    ''' <summary>
    ''' Reads the company's remittance account by joining EMPRESAS to CUENTASBANCARIAS through
    ''' BANCOREMESA. Numeric parts are padded with leading zeros to fixed widths, so CODBANCO 49
    ''' becomes "0049" and CUENTA 123456 becomes "0000123456". The handler checks codpais afterwards
    ''' to decide whether to go on.
    ''' </summary>
    Public Sub Consultar_Banco(ByRef identificacion As String, ByVal codInstalacion As String)
        Dim obcn As OracleConnection, cmd As OracleCommand
        Dim obdr As OracleDataReader
        obcn = New OracleConnection(oradb)
        obcn.ConnectionString = oradb
        obcn.Open()
        Dim busca As String
        busca = "SELECT C.CODPAIS,C.DC,C.CUENTA,C.CODAGENCIA,C.CODCONTROL,C.CODBANCO,E.SUFIJO,E.LETRAS FROM EMPRESAS E INNER JOIN CUENTASBANCARIAS C ON E.BANCOREMESA = C.BANCOID  WHERE E.CODEMPRESA =  :codemp AND CODINSTALACION = :codinst"
        cmd = New OracleCommand(busca, obcn)
        cmd.CommandType = CommandType.Text
        ' ODP.NET binds by position unless BindByName is set, so the parameters must be added in
        ' the order the placeholders appear in the SQL.
        cmd.Parameters.Add(New OracleParameter("codemp", identificacion))
        cmd.Parameters.Add(New OracleParameter("codinst", codInstalacion))
        '--Ejecutamos la sql
        obdr = cmd.ExecuteReader()
        Try
            ' The result of Read is not checked; with no matching row or a null column the Item calls
            ' or CDec throw, and the catch shows ERROR and clears codpais so that no file is written.
            obdr.Read()

            codpais = obdr.Item("CODPAIS")
            ' CDec turns the Oracle number into a Decimal so the custom format can pad it with
            ' zeros.
            codbanco = String.Format("{0:0000}", CDec(obdr.Item("CODBANCO")))
            cuenta = String.Format("{0:0000000000}", CDec(obdr.Item("CUENTA")))
            codagencia = String.Format("{0:0000}", CDec(obdr.Item("CODAGENCIA")))
            dc = String.Format("{0:00}", CDec(obdr.Item("DC")))
            sufijo_emp = String.Format("{0:000}", CDec(obdr.Item("SUFIJO")))
            letras_emp = obdr.Item("LETRAS")
            ' A null control code becomes "00", which keeps the creditor IBAN at its fixed width.
            If IsDBNull(obdr.Item("CODCONTROL")) Then
                codcontrol = "00"
            Else
                codcontrol = String.Format("{0:00}", obdr.Item("CODCONTROL"))
            End If


        Catch ex As Exception
            codpais = ""
            MsgBox("ERROR")

        End Try
        ' A failure in Open or ExecuteReader happens before the Try and is not caught here.
        obcn.Close()


    End Sub
    ''' <summary>
    ''' Fills the company fields (name, NIF, address, town, postcode, SWIFT) for the given code and
    ''' installation. The handler checks nombre afterwards to decide whether to go on. The
    ''' concatenated return value is not used by the handler.
    ''' </summary>
    Public Function Consultar_Persona(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim obcn As OracleConnection, cmd As OracleCommand
        Dim obdr As OracleDataReader
        obcn = New OracleConnection(oradb)
        obcn.ConnectionString = oradb
        obcn.Open()
        Dim busca As String
        ' Both placeholders are bound by position, so codemp must be added before codinst.
        busca = "SELECT CODEMPRESA,NOMBRE,NIF,DIRECCION,POBLACION,CODPOSTAL,SWIFT FROM EMPRESAS WHERE CODEMPRESA = :codemp AND CODINSTALACION = :codinst"
        cmd = New OracleCommand(busca, obcn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add(New OracleParameter("codemp", identificacion))
        cmd.Parameters.Add(New OracleParameter("codinst", codInstalacion))
        '--Ejecutamos la sql
        obdr = cmd.ExecuteReader()
        Try
            obdr.Read()

            nombre = obdr.Item("NOMBRE")
            codemp = obdr.Item("CODEMPRESA")
            nif = obdr.Item("NIF")
            direccion = obdr.Item("DIRECCION")
            poblacion = obdr.Item("POBLACION")
            codPostal = obdr.Item("CODPOSTAL")
            swift = obdr.Item("SWIFT")

        Catch ex As Exception
            ' A missing company or a null column clears nombre, so no file is written with the
            ' values of an earlier run.
            nombre = ""
            MsgBox("NO HAY REGISTROS DISPONIBLES")

        End Try
        obcn.Close()

        ' Joins the values with no separators; for example, code 5 and name "ACME" begin the
        ' string "5ACME".
        Return (codemp & nombre & nif & direccion & poblacion & codPostal & swift)
    End Function
    ''' <summary>
    ''' Counts the company's receipts for the chosen day and totals their amounts. The handler calls
    ''' it before Cabecera because the group header carries both figures before any transaction is
    ''' written. A failure here does not stop file creation.
    ''' </summary>
    Public Function Suma(ByRef identificacion As String, ByVal codInstalacion As String) As String
        Dim obcn As OracleConnection, cmd As OracleCommand
        Dim obdr As OracleDataReader
        obcn = New OracleConnection(oradb)
        obcn.ConnectionString = oradb
        obcn.Open()
        Dim busca As String
        ' TO_CHAR compares the date without its time part, so a receipt at any hour of the chosen
        ' day matches.
        busca = "SELECT COUNT(*) NUMERO_RECIBOS, SUM(IMPORTE) TOTAL_IMPORTE  FROM RECIBOS WHERE CODEMPRESA = :codemp AND CODINSTALACION = :codinst AND TO_CHAR(FECHA,'DDMMYYYY') = :fecha"
        cmd = New OracleCommand(busca, obcn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add(New OracleParameter("codemp", identificacion))
        cmd.Parameters.Add(New OracleParameter("codinst", codInstalacion))
        ' Binds the ddMMyyyy date set by the handler before this call.
        cmd.Parameters.Add(New OracleParameter("fecha", fechasolo_normal.ToString))
        obdr = cmd.ExecuteReader()
        Try
            obdr.Read()
            ' With no receipts SUM returns NULL and the assignment to a Double throws once contar
            ' holds the count; the catch sets suma_total to 0 and shows ERROR.
            contar = obdr.Item("NUMERO_RECIBOS")
            suma_total = obdr.Item("TOTAL_IMPORTE")
        Catch ex As Exception
            suma_total = 0
            MsgBox("ERROR")

        End Try
        obcn.Close()
        ' Returns the total and count joined together; for example, 150.5 and 3 give "150.53". The
        ' handler does not use the result.
        Return (suma_total & contar)
    End Function
    ''' <summary>
    ''' Replaces Ñ with N, ª with a dot, º with a space, and the accented capitals Á É Í Ó Ú with
    ''' plain letters, so "MUÑOZ" becomes "MUNOZ". The replacement is case-sensitive, so lowercase
    ''' letters pass unchanged. No step outputs a character that another step searches for, so the
    ''' order does not matter. Cabecera and Recibos_Bucle repeat this chain inline.
    ''' </summary>
    Public Function Cambiar_char(ByRef cadena As String)
        Dim sw As String = cadena
        sw = Replace(
               Replace(
               Replace(
               Replace(
               Replace(
               Replace(
               Replace(
               Replace(sw.ToString(), "Ñ", "N"),
                                  "ª", "."),
                                  "º", " "),
                                  "Á", "A"),
                                  "É", "E"),
                                  "Í", "I"),
                                  "Ó", "O"),
                                  "Ú", "U")
        Return sw

    End Function
    ''' <summary>
    ''' Reads each receipt joined to its subscriber for the company, installation and date, ordered
    ''' by subscriber code. Each row's columns are copied into the form fields and Recibos_Bucle is
    ''' called to write one transaction. SUBSTR(NUMRECIBO,3) drops the first two characters of the
    ''' receipt number. TO_CHAR with ten zeros plus TRIM pads the code, so 1234 becomes
    ''' "0000001234".
    ''' </summary>
    Public Sub Recibos(ByRef identificacion As String, ByVal codInstalacion As String)
        Dim obcn As OracleConnection, cmd As OracleCommand
        Dim obdr As OracleDataReader
        obcn = New OracleConnection(oradb)
        obcn.ConnectionString = oradb
        obcn.Open()
        Dim busca As String
        busca = "SELECT IMPORTE,SUBSTR(R.NUMRECIBO,3) NRECIBO,TRIM(TO_CHAR(A.CODIGO,'0000000000')) COD,R.DESCRIPCION3,A.NOMBRE,A.APELLIDOS,A.DIRECCION,A.DC,A.CUENTA,A.CODAGENCIA,A.CODCONTROL,A.CODBANCO,A.CODPOSTAL,A.POBLACION,A.DNI,A.MANDATO,A.FECHAFIRMA FROM RECIBOS R INNER JOIN ABONADOS A ON (R.CODIGO = A.CODIGO AND R.CODINSTALACION = A.CODINSTALACION) WHERE CODEMPRESA = :codemp AND A.CODINSTALACION = :codinst  AND TO_CHAR(FECHA,'DDMMYYYY') = :fecha ORDER BY A.CODIGO"

        cmd = New OracleCommand(busca, obcn)
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add(New OracleParameter("codemp", identificacion))
        cmd.Parameters.Add(New OracleParameter("codinst", codInstalacion))
        cmd.Parameters.Add(New OracleParameter("fecha", fechasolo_normal.ToString))
        obdr = cmd.ExecuteReader()
        ' With no rows, nothing is written between the payment header and the closing PmtInf, but
        ' the file is still completed.
        If obdr.HasRows Then

            ' An error in any row ends the loop. Blocks already written stay in the file, and the
            ' handler still writes the closing tags.
            Try
                While obdr.Read()
                    ' A null amount is 0, as SUM and COUNT in Suma take it for NbOfTxs and CtrlSum.
                    If IsDBNull(obdr.Item("IMPORTE")) Then
                        importe_rec = 0
                    Else
                        importe_rec = obdr.Item("IMPORTE")
                    End If

                    If IsDBNull(obdr.Item("DESCRIPCION3")) Then
                        desc_recibo = " "
                    Else
                        desc_recibo = obdr.Item("DESCRIPCION3")
                    End If

                    If IsDBNull(obdr.Item("NRECIBO")) Then
                        numero_rec = " "
                    Else
                        numero_rec = obdr.Item("NRECIBO")
                    End If

                    If IsDBNull(obdr.Item("COD")) Then
                        cod_usr = " "
                    Else
                        cod_usr = obdr.Item("COD")
                    End If
                    If IsDBNull(obdr.Item("NOMBRE")) Then
                        nombre_usr = " "
                    Else
                        nombre_usr = obdr.Item("NOMBRE")
                    End If
                    If IsDBNull(obdr.Item("APELLIDOS")) Then
                        apellidos_usr = " "
                    Else
                        apellidos_usr = obdr.Item("APELLIDOS")
                    End If
                    If IsDBNull(obdr.Item("DNI")) Then
                        dni_usr = " "
                    Else
                        dni_usr = obdr.Item("DNI")
                    End If
                    If IsDBNull(obdr.Item("DIRECCION")) Then
                        direccion_usr = " "
                    Else
                        direccion_usr = obdr.Item("DIRECCION")
                    End If
                    If IsDBNull(obdr.Item("CODPOSTAL")) Then
                        cod_postal_usr = " "
                    Else
                        cod_postal_usr = obdr.Item("CODPOSTAL")
                    End If
                    If IsDBNull(obdr.Item("POBLACION")) Then
                        poblacion_usr = " "
                    Else
                        poblacion_usr = obdr.Item("POBLACION")
                    End If
                    If IsDBNull(obdr.Item("CODBANCO")) Then
                        codbanco1 = " "
                    Else
                        ' Padding to fixed widths keeps the debtor IBAN aligned; CODBANCO 49
                        ' becomes "0049".
                        codbanco1 = String.Format("{0:0000}", obdr.Item("CODBANCO"))
                    End If
                    If IsDBNull(obdr.Item("CUENTA")) Then
                        cuenta1 = " "
                    Else
                        cuenta1 = String.Format("{0:0000000000}", obdr.Item("CUENTA"))
                    End If
                    If IsDBNull(obdr.Item("CODAGENCIA")) Then
                        codagencia1 = " "
                    Else
                        codagencia1 = String.Format("{0:0000}", obdr.Item("CODAGENCIA"))
                    End If
                    If IsDBNull(obdr.Item("DC")) Then
                        dc1 = " "
                    Else
                        dc1 = String.Format("{0:00}", obdr.Item("DC"))
                    End If
                    If IsDBNull(obdr.Item("CODCONTROL")) Then
                        codcontrol1 = "00"
                    Else
                        codcontrol1 = String.Format("{0:00}", obdr.Item("CODCONTROL"))
                    End If
                    ' Recibos_Bucle reads only the fields assigned above, so every one of them
                    ' must be set before this call.
                    Recibos_Bucle()
                End While

            Catch ex As Exception
                MsgBox("ERROR")

            End Try
        End If
        obcn.Close()

    End Sub
    ''' <summary>
    ''' Creates or overwrites ruta\nombre_fichero.xml and writes the XML declaration, the Document
    ''' root, GrpHdr and the opening of PmtInf up to CdtrSchmeId. CstmrDrctDbtInitn and PmtInf stay
    ''' open for the transaction blocks and the handler's closing tags. It must run after
    ''' Consultar_Persona, Consultar_Banco and Suma, because it reads their fields.
    ''' </summary>
    Private Sub Cabecera()

        obj = CreateObject("Scripting.FileSystemObject")
        archivo = obj.CreateTextFile(ruta.Text & "\" & nombre_fichero.Text & ".xml", True)
        archivo.WriteLine("<?xml version = ""1.0"" encoding=""UTF-8""?>")
        archivo.WriteLine("<Document xmlns=""urn:iso:std:iso:20022:tech:xsd:pain.008.001.02"" xmlns:xsi = ""http://www.w3.org/2001/XMLSchema-instance"">")
        archivo.WriteLine(vbTab & "<CstmrDrctDbtInitn>")
        archivo.WriteLine(vbTab & vbTab & "<GrpHdr>")
        ' MsgId is "PRE" + two-digit installation + two-digit company + yyyyMMdd. Installation 1
        ' and company 5 give "PRE0105" followed by the eight-digit date.
        archivo.WriteLine(vbTab & vbTab & vbTab & "<MsgId>" & "PRE" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & fechasolo & "</MsgId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<CreDtTm>" & fecha_actual & "</CreDtTm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<NbOfTxs>" & contar.ToString & "</NbOfTxs>")
        ' The "###0.00" format uses the current culture's decimal separator and no grouping, so a
        ' comma is swapped for a dot. Under a comma culture, 1234.5 becomes "1234,50" and then
        ' "1234.50".
        archivo.WriteLine(vbTab & vbTab & vbTab & "<CtrlSum>" & Replace(suma_total.ToString("###0.00"), ",", ".") & "</CtrlSum>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<InitgPty>")
        ' Characters are replaced before SecurityElement.Escape, which then turns & < > " ' into
        ' entities.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Nm>" & Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</Nm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<OrgId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Othr>")
        ' The creditor identifier is "ES80" + three-digit suffix + NIF. The same value is written
        ' again in CdtrSchmeId.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Id>" & "ES80" & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "</Othr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</OrgId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</InitgPty>")
        archivo.WriteLine(vbTab & vbTab & "</GrpHdr>")
        archivo.WriteLine(vbTab & vbTab & "<PmtInf>")
        ' The company NIF also serves as the payment information identifier.
        archivo.WriteLine(vbTab & vbTab & vbTab & "<PmtInfId>" & nif.ToString & "</PmtInfId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<PmtMtd>DD</PmtMtd>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<PmtTpInf>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<SvcLvl>")
        ' The service level, local instrument COR1 and sequence type RCUR are fixed for every
        ' file.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Cd>COR1</Cd>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</SvcLvl>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<LclInstrm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Cd>COR1</Cd>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</LclInstrm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<SeqTp>RCUR</SeqTp>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</PmtTpInf>")
        ' Requested collection date, in yyyy-MM-dd form, from the picker.
        archivo.WriteLine(vbTab & vbTab & vbTab & "<ReqdColltnDt>" & fecha_cobro & "</ReqdColltnDt>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<Cdtr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Nm>" & Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</Nm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<PstlAdr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Ctry>ES</Ctry>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<AdrLine>" & Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</AdrLine>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</PstlAdr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</Cdtr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<CdtrAcct>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Id>")
        ' Fixed-width concatenation of the creditor account parts read by Consultar_Banco.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<IBAN>" & codpais.ToString & codcontrol.ToString & codbanco.ToString & codagencia.ToString & dc.ToString & cuenta.ToString & "</IBAN>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</CdtrAcct>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<CdtrAgt>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<FinInstnId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<BIC>" & swift.ToString & "</BIC>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</FinInstnId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</CdtrAgt>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "<CdtrSchmeId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<PrvtId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Othr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Id>" & "ES80" & sufijo_emp.ToString & nif.ToString & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<SchmeNm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Prtry>SEPA</Prtry>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "</SchmeNm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "</Othr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</PrvtId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</CdtrSchmeId>")
    End Sub
    ''' <summary>
    ''' Writes one DrctDbtTxInf block from the current receipt fields. Recibos calls it once per
    ''' row, and it needs archivo to have been opened by Cabecera.
    ''' </summary>
    Private Sub Recibos_Bucle()
        ' The mandate identifier is the company letters + ten-digit subscriber code + 23 spaces.
        ' Letters "AB" and code "0000001234" give "AB0000001234" followed by 23 spaces, and those
        ' spaces are written into MndtId.
        mandato = letras_emp.ToString & cod_usr & "                       "
        archivo.WriteLine(vbTab & vbTab & vbTab & "<DrctDbtTxInf>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<PmtId>")
        ' InstrId and EndToEndId are both "R" + two-digit installation + two-digit company +
        ' receipt number. Installation 1, company 5 and receipt "123" give "R0105123".
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<InstrId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</InstrId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<EndToEndId>R" & String.Format("{0:00}", gnINSTALACION) & String.Format("{0:00}", codemp) & numero_rec & "</EndToEndId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</PmtId>")
        ' The amount uses the same culture-to-dot conversion as CtrlSum; a null amount was set to
        ' 0 in Recibos.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<InstdAmt Ccy=""EUR"">" & Replace(importe_rec.ToString("###0.00"), ",", ".") & "</InstdAmt>")

        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<DrctDbtTx>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<MndtRltdInf>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<MndtId>" & mandato & "</MndtId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<DtOfSgntr>2009-10-31</DtOfSgntr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<AmdmntInd>0</AmdmntInd>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</MndtRltdInf>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</DrctDbtTx>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<DbtrAgt>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<FinInstnId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Othr>")
        ' The debtor's bank is given as NOTPROVIDED rather than a BIC.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Id>NOTPROVIDED</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "</Othr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</FinInstnId>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</DbtrAgt>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<Dbtr>")
        ' The name is written as surnames + "," + given name, with both parts cleaned and then
        ' escaped together. A null given name, stored as a space, leaves "GARCIA, ".
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Nm>" & Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(apellidos_usr.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U") & "," & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(nombre_usr.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</Nm>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<PstlAdr>")
        ' The debtor's country is taken from the creditor account's codpais.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<Ctry>" & codpais.ToString & "</Ctry>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<AdrLine>" & Security.SecurityElement.Escape(Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(direccion_usr.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</AdrLine>")

        ' Second address line is postcode, a space, then the cleaned town name.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<AdrLine>" & Security.SecurityElement.Escape(cod_postal_usr.ToString & " " & Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(poblacion_usr.ToString(), "Ñ", "N"), "ª", "."), "º", " "), "Á", "A"), "É", "E"), "Í", "I"), "Ó", "O"), "Ú", "U")) & "</AdrLine>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</PstlAdr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</Dbtr>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<DbtrAcct>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Id>")
        ' The debtor IBAN uses the creditor's country code with the row's account parts. A null
        ' part was stored as a single space, so it appears as a space here.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "<IBAN>" & codpais.ToString & codcontrol1.ToString & codbanco1.ToString & codagencia1.ToString & dc1.ToString & cuenta1.ToString & "</IBAN>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "</Id>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</DbtrAcct>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "<RmtInf>")
        ' The description is escaped but its accented characters are not replaced.
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & vbTab & "<Ustrd>" & Security.SecurityElement.Escape(desc_recibo.ToString) & "</Ustrd>")
        archivo.WriteLine(vbTab & vbTab & vbTab & vbTab & "</RmtInf>")
        archivo.WriteLine(vbTab & vbTab & vbTab & "</DrctDbtTxInf>")

    End Sub
    ''' <summary>
    ''' Runs the whole export: sets dates, checks input, loads the company and bank data, totals the
    ''' receipts, writes the header, the transactions and the closing tags, then closes the file.
    ''' </summary>
    Private Sub btn_Generar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_Generar.Click

        ' The picker date is formatted three ways: ddMMyyyy for the SQL filters, yyyyMMdd for
        ' MsgId, and yyyy-MM-dd for ReqdColltnDt.
        fechasolo_normal = DateTimePicker1.Value.Date.ToString("ddMMyyyy")
        fechasolo = DateTimePicker1.Value.Date.ToString("yyyyMMdd")
        fecha_cobro = DateTimePicker1.Value.Date.ToString("yyyy-MM-dd")
        ' "T" is not a custom format specifier, so it is copied literally between the date and the
        ' time.
        fecha_actual = Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")
        fecha_sin_hora = Date.Today.ToString("yyyy-MM-dd")

        ' An empty company code is rejected here, and a company or bank account that could not be
        ' read below; folder and file name are not checked before the file is created.
        If codigo_empresa.Text = "" Then
            MsgBox("EL CAMPO NO PUEDE ESTAR VACIO")
            Exit Sub
        End If

        leer_config()
        Consultar_Persona(codigo_empresa.Text, gnINSTALACION)
        Consultar_Banco(codigo_empresa.Text, gnINSTALACION)
        ' Or evaluates both sides. Either lookup failing stops the run before Cabecera creates the
        ' file.
        If nombre = "" Or codpais = "" Then Exit Sub
        Suma(codigo_empresa.Text, gnINSTALACION)
        ' Cabecera must come before Recibos, because it opens archivo, which Recibos_Bucle writes
        ' to.
        Cabecera()
        Recibos(codigo_empresa.Text, gnINSTALACION)
        ' The closing tags are written even if Recibos stopped on an error, so the XML stays well
        ' formed.
        archivo.WriteLine(vbTab & vbTab & "</PmtInf>")
        archivo.WriteLine(vbTab & "</CstmrDrctDbtInitn>")
        archivo.WriteLine("</Document>")
        archivo.Close()
        MsgBox("Fichero Creado")

    End Sub

End Class
