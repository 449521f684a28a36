' Reads and rewrites line-based XML files, loads one XML file into the shared DataSet ds, copies
' rows from some of its tables into SQL Server tables, and shows file lines or a table on the
' form. Button1 passes every line after the first through parserow, which escapes the text between
' a line's opening and closing tag. LoadXMLDoc parses filepath, and on each XmlException it calls
' ReplaceSpecialChars on the reported line and tries again. Button2 fills ds. Button4 and
' btnShowINGrid read ds, so they depend on Button2 having run first; until then ds has no tables
' and every ds.Tables(n) throws.
Imports System.IO

Imports System.Xml

Public Class Form1

    ''' <summary>
    ''' The file that LoadXMLDoc parses and that ReplaceSpecialChars rewrites in place.
    ''' </summary>
    Dim filepath As String = "D:\EDK_Files\IL_Daten\20140630_Adressen_Muster\BNK020L_SMPB_EDOKA_ADDR_FULL_20140627153241.xml"
    ''' <summary>
    ''' Replaced on every Button2 click; the update methods and the grid button index its tables by
    ''' position.
    ''' </summary>
    Dim ds As New DataSet


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Input is decoded as code page 1252, while the writer uses StreamWriter's default encoding.
    ''' The first line is copied as read and never goes through parserow. For an empty input the
    ''' first ReadLine gives Nothing, WriteLine writes an empty line, and the loop does not run.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim infile As String = "D:\EDK_Files\IL_Daten\20140630_Adressen_Muster\BNK010L_SMPB_EDOKA_ADDR_FULL_20140701090800.xml"
        Dim outfile As String = "D:\EDK_Files\IL_Daten\20140630_Adressen_Muster\Dummy_XML_Mod.xml"

        Dim sr As TextReader = New StreamReader(infile, System.Text.Encoding.GetEncoding(1252))
        Dim sw As TextWriter = New StreamWriter(outfile)

        Dim s As String = sr.ReadLine
        sw.WriteLine(s)
        s = sr.ReadLine
        Do Until s Is Nothing
            parserow(s)
            sw.WriteLine(s)
            s = sr.ReadLine
        Loop
        sw.Flush()
        sw.Close()
    End Sub

    ''' <summary>
    ''' Rewrites the line through ByRef and returns no value. Example: "
    ''' &lt;N&gt;A&amp;B&lt;/N&gt;" splits on "&gt;" into "  &lt;N", "A&amp;B&lt;/N" and "".
    ''' Splitting the middle part on "&lt;" gives "A&amp;B" and "/N", so the line becomes "
    ''' &lt;N&gt;A&amp;amp;B&lt;/N&gt;".
    ''' </summary>
    Function parserow(ByRef s As String)
        Dim tmpSplit() As String = s.Split(New Char() {">"c}) 'here we use ">" as a delimeter 
        Dim FirstPart As String = tmpSplit(0) + ">"
        Dim EndPart As String = ""
        Dim contentPart As String = ""
        Dim zeile() As String
        ' A line with a single ">", such as "<Root>", comes out as tmpSplit(0) plus ">", which is
        ' the same text.
        If tmpSplit.Length > 2 Then  'check that we have at least something "<"
            zeile = tmpSplit(1).Split(New Char() {"<"c})
            ' Exactly one "<" between the first and second ">" means plain content followed by the
            ' closing tag. Text after the second ">" is not kept; for "<A>x</A>" that text is
            ' empty.
            If zeile.Length = 2 Then
                EndPart = "<" + zeile(1) + ">"
                contentPart = zeile(0)
                ' "&" must be replaced first, or the "&" of every entity added below would be
                ' escaped again, such as "&lt;" turning into "&amp;lt;".
                contentPart = contentPart.Replace("&", "&amp;")
                contentPart = contentPart.Replace("'", "&apos;")
                contentPart = contentPart.Replace("<", "&lt;")
                contentPart = contentPart.Replace(">", "&gt;")
                contentPart = contentPart.Replace("""", "&quot;")

                ' After the five XML escapes, the umlauts and ß are written as numeric references
                ' to their Unicode code points, so the output holds them as ASCII whatever
                ' encoding the writer uses.
                contentPart = contentPart.Replace("Ä", "&#196;")
                contentPart = contentPart.Replace("Ö", "&#214;")
                contentPart = contentPart.Replace("Ü", "&#220;")
                contentPart = contentPart.Replace("ä", "&#228;")
                contentPart = contentPart.Replace("ö", "&#246;")
                contentPart = contentPart.Replace("ü", "&#252;")
                contentPart = contentPart.Replace("ß", "&#223;")

            Else
                ' This branch is for content that itself holds ">". Example: "<A>x>y</A>" is
                ' rejoined to "x>y</A>", which yields content "x&gt;y" and EndPart "</A>".
                Dim i As Integer = 0
                Dim s1 As String = ""
                s1 = tmpSplit(1)
                For i = 2 To tmpSplit.Length - 1
                    s1 += ">" + tmpSplit(i)
                Next
                zeile = s1.Split(New Char() {"<"c})
                ' If the rejoined text holds more than one "<", content and EndPart stay empty and
                ' the line shrinks to FirstPart.
                If zeile.Length = 2 Then
                    ' No ">" is appended, because rejoining keeps the final ">" inside zeile(1),
                    ' as in "/A>".
                    EndPart = "<" + zeile(1)
                    contentPart = zeile(0)
                    contentPart = contentPart.Replace("&", "&amp;")
                    contentPart = contentPart.Replace("'", "&apos;")
                    contentPart = contentPart.Replace("<", "&lt;")
                    contentPart = contentPart.Replace(">", "&gt;")
                    contentPart = contentPart.Replace("""", "&quot;")

                    contentPart = contentPart.Replace("Ä", "&#196;")
                    contentPart = contentPart.Replace("Ö", "&#214;")
                    contentPart = contentPart.Replace("Ü", "&#220;")
                    contentPart = contentPart.Replace("ä", "&#228;")
                    contentPart = contentPart.Replace("ö", "&#246;")
                    contentPart = contentPart.Replace("ü", "&#252;")
                    contentPart = contentPart.Replace("ß", "&#223;")
                End If
            End If
        End If
        s = FirstPart + contentPart + EndPart
    End Function

    ''' <summary>
    ''' linenumber is 1-based, matching XmlException.LineNumber. The method changes at most one
    ''' character on that line, then copies the rest of the file unchanged. If the first File.Copy
    ''' fails, the message is shown and the exception is rethrown before filepath is touched.
    ''' </summary>
    Private Sub ReplaceSpecialChars(ByVal linenumber As Long)
        Dim sw As StreamWriter
        Dim sr As StreamReader
        Dim strPart As String = " "
        Dim sExt As String = "D:\EDK_Files\IL_Daten\20140630_Adressen_Muster\BNK020L_SMPB_EDOKA_ADDR_FULL_20140627153241_mod.xml"

        Try
            File.Copy(filepath, sExt, True)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Throw
        End Try

        ' Opening the writer truncates filepath, so the copy to sExt must come first; all reading
        ' is done from that copy, and any failure below puts the copy back.
        sw = New StreamWriter(filepath)
        Try
            'auto-flush
            sw.AutoFlush = True
            sr = New StreamReader(sExt)
            Dim k As Long = 0
            Dim s As String
            Do While k < (linenumber - 1)
                s = sr.ReadLine
                sw.WriteLine(s)
                k = k + 1
            Loop
            Dim spos As Integer
            s = sr.ReadLine
            ' Only the first "&" on the line that starts no entity is replaced, and a match in column 0
            ' is not counted (a failed Match has Index 0 too). A "<" is looked for after the line's
            ' indent and the "<" of its own tag.
            spos = Regex.Match(s, "&(?!(amp|lt|gt|quot|apos|#[0-9]+|#x[0-9a-fA-F]+);)").Index
            If spos > 0 Then
                strPart = "&amp;"
            Else
                ' The search starts one past the indent, skipping the tag's own "<". Example: in "
                ' <a>x<y</a>" the indent is 2, the search starts at 3 and finds index 6, giving "
                ' <a>x&lt;y</a>".
                spos = s.IndexOf("<", s.Length - s.TrimStart().Length + 1)
                If spos > 0 Then
                    strPart = "&lt;"
                End If
            End If
            ' A line with nothing to replace leaves spos at -1, and Substring throws.
            s = s.Substring(0, spos) + strPart + s.Substring(spos + 1)

            sw.WriteLine(s)

            ' The rest of the file is copied in one read; the WriteLine after it ends the file
            ' with a line break.
            s = sr.ReadToEnd

            sw.WriteLine(s)
        Catch
            ' sr is Nothing here if opening the reader failed, which the null-conditional call
            ' allows for.
            sr?.Close()
            sw.Close()
            File.Copy(sExt, filepath, True)
            Throw
        End Try
        'clean up
        sr.Close()
        sr = Nothing

        sw.Flush()
        sw.Close()
        sw = Nothing
    End Sub

    ''' <summary>
    ''' Each XmlException leads to a repair of one character and a recursive retry. A file with n
    ''' bad characters therefore takes n+1 loads, and recursion ends only on success or when
    ''' ReplaceSpecialChars throws. Exceptions other than XmlException propagate.
    ''' </summary>
    Public Function LoadXMLDoc() As XmlDocument
        Try
            Dim xmlDoc As New XmlDocument
            xmlDoc.Load(filepath)
            Return xmlDoc
        Catch ex As XmlException
            ReplaceSpecialChars(ex.LineNumber)
            Return LoadXMLDoc()
        End Try
    End Function

    ''' <summary>
    ''' ds is replaced before the read, so the tables from the last load are gone even if this read
    ''' fails. ReadXml infers the tables from the element nesting.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            ds = New DataSet
            ds.ReadXml("D:\EDK_Files\IL_Daten\Demo_Partnerstamm.xml")
            MsgBox(ds.Tables.Count)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim infile As String = "D:\EDK_Files\IL_Daten\Demo_Partnerstamm.xml"
        Dim sr As TextReader = New StreamReader(infile)

        Dim s As String
        Dim i As Integer
        TextBox2.Text = ""
        i = 0
        s = sr.ReadLine
        ' The first line is line 1. Lines from TextBox1 up to TextBox3 are shown, and a
        ' non-numeric box shows the InvalidCastException's message.
        Try
            Do Until s Is Nothing
                i = i + 1
                If i >= TextBox1.Text Then
                    TextBox2.Text = TextBox2.Text + vbCrLf + s
                End If
                ' The reader is closed here because Exit Sub skips the Close at the end. After a
                ' caught exception, execution still reaches that final Close.
                If i >= TextBox3.Text Then
                    sr.Close()
                    Exit Sub
                End If
                s = sr.ReadLine
            Loop
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        sr.Close()
    End Sub

    ''' <summary>
    ''' Each call uses its own adapter and connection. A failure stops the later calls, while rows
    ''' already inserted by earlier calls stay in the database.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        update_il_Partner()
        update_il_Adressen()
        update_IL_Personenbeziehung()
    End Sub

    ''' <summary>
    ''' Pattern shared by all four update methods: read the target table, append one new row per row
    ''' of a ds table, then write back. Values are copied by column position j, so column j of the
    ''' ds table must line up with column j of the SQL table. The ds table also needs at least as
    ''' many columns as the SQL table.
    ''' </summary>
    Sub update_il_Partner_Adresse()
        Dim cs As String = ConfigurationManager.ConnectionStrings("edoka").ConnectionString
        Dim cn As New SqlClient.SqlConnection(cs)

        Dim dt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter("Select * from __IL_Partner_Adresse", cn)

        ' b is not referenced again, but building it attaches to da and supplies the INSERT
        ' command that Update needs.
        Dim b As New SqlClient.SqlCommandBuilder(da)

        ' Fill opens and closes the connection itself. It loads the table's columns, which size
        ' the copy loop, and also its existing rows.
        da.Fill(dt)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To ds.Tables(3).Rows.Count - 1
            Dim dr As DataRow
            dr = dt.NewRow
            For j = 0 To dt.Columns.Count - 1
                dr(j) = ds.Tables(3).Rows(i).Item(j)
            Next
            dt.Rows.Add(dr)
        Next

        ' Only rows added above are in the Added state, so Update sends just INSERTs and leaves
        ' the fetched rows alone. A duplicate key makes Update throw.
        da.Update(dt)
    End Sub

    ''' <summary>
    ''' Same pattern as update_il_Partner_Adresse, sending ds table 3 to __IL_Partner.
    ''' </summary>
    Sub update_il_Partner()
        Dim cs As String = ConfigurationManager.ConnectionStrings("edoka").ConnectionString
        Dim cn As New SqlClient.SqlConnection(cs)

        Dim dt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter("Select * from __IL_Partner", cn)

        Dim b As New SqlClient.SqlCommandBuilder(da)

        da.Fill(dt)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To ds.Tables(3).Rows.Count - 1
            Dim dr As DataRow
            dr = dt.NewRow
            For j = 0 To dt.Columns.Count - 1
                dr(j) = ds.Tables(3).Rows(i).Item(j)
            Next
            dt.Rows.Add(dr)
        Next

        da.Update(dt)
    End Sub

    ''' <summary>
    ''' Same pattern, sending ds table 5 to __IL_Adressen.
    ''' </summary>
    Sub update_il_Adressen()
        Dim cs As String = ConfigurationManager.ConnectionStrings("edoka").ConnectionString
        Dim cn As New SqlClient.SqlConnection(cs)

        Dim dt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter("Select * from __IL_Adressen", cn)

        Dim b As New SqlClient.SqlCommandBuilder(da)

        da.Fill(dt)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To ds.Tables(5).Rows.Count - 1
            Dim dr As DataRow
            dr = dt.NewRow
            For j = 0 To dt.Columns.Count - 1
                dr(j) = ds.Tables(5).Rows(i).Item(j)
            Next
            dt.Rows.Add(dr)
        Next

        da.Update(dt)
    End Sub


    ''' <summary>
    ''' Same pattern, sending ds table 7 to __IL_Personenbeziehung.
    ''' </summary>
    Sub update_IL_Personenbeziehung()
        Dim cs As String = ConfigurationManager.ConnectionStrings("edoka").ConnectionString
        Dim cn As New SqlClient.SqlConnection(cs)

        Dim dt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter("Select * from __IL_Personenbeziehung", cn)

        Dim b As New SqlClient.SqlCommandBuilder(da)

        da.Fill(dt)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To ds.Tables(7).Rows.Count - 1
            Dim dr As DataRow
            dr = dt.NewRow
            For j = 0 To dt.Columns.Count - 1
                dr(j) = ds.Tables(7).Rows(i).Item(j)
            Next
            dt.Rows.Add(dr)
        Next

        da.Update(dt)
    End Sub

    Private Sub btnShowINGrid_Click(sender As Object, e As EventArgs) Handles btnShowINGrid.Click
        ' The grid is cleared first, so after a failure it stays empty instead of showing the
        ' previous table. Table numbers are zero-based.
        DataGridView1.DataSource = Nothing
        ' A non-numeric value or an index beyond ds.Tables.Count shows the exception's message.
        Try
            Dim tblNumber As Integer = CInt(txtTableNo.Text)
            DataGridView1.DataSource = ds.Tables(tblNumber)
            MsgBox(ds.Tables(tblNumber).Rows.Count)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
