Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Escribe una planilla .xlsx de una sola hoja (Office Open XML) con ZipArchive: fila 1 los
''' encabezados, después una fila por cada arreglo de valores. Cada celda lleva su referencia.
''' </summary>
Public NotInheritable Class ExcelXlsx

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the whole worksheet XML in memory first, then writes five package parts into a new
    ''' zip. The workbook part's sheet and its relationship both use rId1, and they must match the
    ''' entry in xl/_rels/workbook.xml.rels.
    ''' </summary>
    Public Shared Sub Guardar(ruta As String, nombreHoja As String, encabezados As List(Of String), filas As List(Of Object()))
        Dim hoja As New StringBuilder()
        hoja.Append("<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>")
        hoja.Append("<worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
        Dim todas As New List(Of Object())
        ' The headers are cast to Object so they join the data rows as row 1 and go through Celda
        ' like any other value.
        todas.Add(encabezados.Cast(Of Object)().ToArray())
        todas.AddRange(filas)
        For f As Integer = 0 To todas.Count - 1
            ' Rows are numbered from 1, and row 1 holds the headers, so the third data row (f = 3)
            ' gets "4".
            Dim nro = (f + 1).ToString(CultureInfo.InvariantCulture)
            hoja.Append("<row r=""" & nro & """>")
            Dim valores = todas(f)
            ' A Nothing row still writes an empty row element, so the rows after it keep their
            ' numbers.
            If valores IsNot Nothing Then
                For c As Integer = 0 To valores.Length - 1
                    ' For example, column index 2 in row 4 gives the reference "C4".
                    hoja.Append(Celda(LetraColumna(c) & nro, valores(c)))
                Next
            End If
            hoja.Append("</row>")
        Next
        hoja.Append("</sheetData></worksheet>")

        ' ZipArchiveMode.Create cannot open a file that already exists, so any old file at the
        ' path is removed first.
        If File.Exists(ruta) Then File.Delete(ruta)
        Using zip = ZipFile.Open(ruta, ZipArchiveMode.Create)
            frmImportarListaProveedor.AgregarZip(zip, "[Content_Types].xml",
                "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
                "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types"">" &
                "<Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/>" &
                "<Default Extension=""xml"" ContentType=""application/xml""/>" &
                "<Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" &
                "<Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>" &
                "</Types>")
            frmImportarListaProveedor.AgregarZip(zip, "_rels/.rels",
                "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
                "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
                "<Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/>" &
                "</Relationships>")
            ' The sheet name is cleaned by NombreHojaValido and then XML-escaped before it goes
            ' into the attribute.
            frmImportarListaProveedor.AgregarZip(zip, "xl/workbook.xml",
                "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
                "<workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
                "<sheets><sheet name=""" & frmImportarListaProveedor.XmlTexto(NombreHojaValido(nombreHoja)) & """ sheetId=""1"" r:id=""rId1""/></sheets></workbook>")
            frmImportarListaProveedor.AgregarZip(zip, "xl/_rels/workbook.xml.rels",
                "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
                "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
                "<Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/>" &
                "</Relationships>")
            frmImportarListaProveedor.AgregarZip(zip, "xl/worksheets/sheet1.xml", hoja.ToString())
        End Using
    End Sub

    ''' <summary>Números como valor; fechas como texto dd/MM/yyyy HH:mm; sin valor, imagen o bytes: sin celda.</summary>
    Private Shared Function Celda(referencia As String, valor As Object) As String
        ' These values return an empty string, so no cell element is written at all and the cell
        ' is left blank.
        If valor Is Nothing OrElse valor Is DBNull.Value OrElse TypeOf valor Is Byte() OrElse TypeOf valor Is Image Then Return ""
        Select Case True
            Case TypeOf valor Is Decimal, TypeOf valor Is Double, TypeOf valor Is Single, TypeOf valor Is Integer,
                 TypeOf valor Is Long, TypeOf valor Is Short, TypeOf valor Is Byte
                ' The invariant culture always writes a dot as the decimal separator, so 1234.5 is
                ' written as "1234.5" whatever the system locale is.
                Return "<c r=""" & referencia & """><v>" & Convert.ToString(valor, CultureInfo.InvariantCulture) & "</v></c>"
            Case TypeOf valor Is Boolean
                Return "<c r=""" & referencia & """ t=""b""><v>" & If(CBool(valor), "1", "0") & "</v></c>"
            Case TypeOf valor Is Date
                ' A date becomes text here, not a number, so it falls through to the inline-string
                ' cell below.
                valor = CDate(valor).ToString("dd/MM/yyyy HH:mm", CultureInfo.InvariantCulture)
        End Select
        ' Characters outside the range that XmlConvertValido accepts are dropped, such as ChrW(1).
        Dim texto = New String(valor.ToString().Where(Function(ch) XmlConvertValido(ch)).ToArray())
        ' xml:space="preserve" keeps leading and trailing spaces in the text.
        Return "<c r=""" & referencia & """ t=""inlineStr""><is><t xml:space=""preserve"">" & frmImportarListaProveedor.XmlTexto(texto) & "</t></is></c>"
    End Function

    Private Shared Function XmlConvertValido(ch As Char) As Boolean
        Return ch = ChrW(9) OrElse ch = ChrW(10) OrElse ch = ChrW(13) OrElse (ch >= ChrW(32) AndAlso ch <= ChrW(&HFFFD))
    End Function

    ''' <summary>0 = A, 25 = Z, 26 = AA...</summary>
    Private Shared Function LetraColumna(indice As Integer) As String
        Dim letras = ""
        ' This is base 26 with no zero digit. Index 27 gives n = 28, then resto 1 gives "B", then
        ' n = 1 and resto 0 gives "A", so the result is "AB".
        Dim n = indice + 1
        While n > 0
            Dim resto = (n - 1) Mod 26
            letras = ChrW(AscW("A"c) + resto) & letras
            n = (n - 1) \ 26
        End While
        Return letras
    End Function

    Private Shared Function NombreHojaValido(nombre As String) As String
        ' Characters Excel forbids in sheet names are removed and the result is trimmed. A Nothing
        ' name counts as empty.
        Dim limpio = New String(If(nombre, "").Where(Function(ch) ":\/?*[]".IndexOf(ch) < 0).ToArray()).Trim()
        ' Excel limits sheet names to 31 characters.
        If limpio.Length > 31 Then limpio = limpio.Substring(0, 31)
        ' A name left empty after cleaning falls back to "Hoja1".
        Return If(limpio = "", "Hoja1", limpio)
    End Function

End Class
