' Generator of the unit's vehicle A/C database files (dbecold.db, dbecold1234yf.db) from a plain text
' source, in the binary layout that the app's reader defines (001_R1234YFapp/src/modDb.vb: db_ReadHeader,
' app_ReadLevel, app_ReadVoceList, app_ReadData, ReadMsg). Numbers are big-endian.
'   header, 44 bytes: TypeDB u16, VersioneDB u16, DimDB u32 (file size), DimAreaPtr u32 (44), then the u32
'     pointers ptrAreaMSGValori, ptrAreaSelezioneAuto, ptrAreaDatiAuto, ptrAreaDiagnostica_1105,
'     ptrAreaDiagnostica, ptrAreaEsiti, ptrAreaMSGLingua, ptrTblBlockMsg; the areas that nothing reads
'     (diagnostics, outcomes, message blocks) are left out and their pointers are 0.
'   selection area: number of selection levels u16, then the first level.
'   level: item count u16, pointer to the parent level u32 (0 for the first level), then per item its text
'     id u16 (value area) and a pointer u32 to the next level or, from the last level, to the data record.
'   data record: charge in grams u16, row count u16, per row a label id u16 (bit 15 set: language area)
'     and a value id u16 (value area), then the diagnostic table id u16 (0).
'   value area: zero-terminated strings, an id being a string's position.
'   language area: language count u16, a u32 pointer per language (modLingue.LNGG order) to its
'     zero-terminated labels.
' Source: '#' starts a comment line; settings type=, version=<major>.<minor>, levels=<names>,
' labels.<LNGG name>=<labels> (labels.EN serves every language not listed); then one vehicle per line:
' its level texts and its data values, ';'-separated; the first data value is the charge in grams. A row
' with an empty value is left out of the record. Texts are ASCII (the reader turns each byte into a Chr).
'   DbGen <source.txt> <file.db>
Imports System.IO

Module DbGen
    ''' <summary>The app's languages in modLingue.LNGG order: the index of each one's pointer.</summary>
    Private ReadOnly Lingue() As String = {"IT", "EN", "DE", "FR", "ES", "PR", "NL", "CZ", "SL", "CR", "GR", "HU",
        "PL", "SW", "FI", "NO", "DA", "TK", "BG", "RU", "RO", "CN", "JP", "KO", "US", "CA", "EU", "ARA", "VI"}
    Private Const DIM_HEADER As Integer = 44

    Private Class Nodo
        Public Testo As String
        Public Padre As Nodo
        Public Figli As New List(Of Nodo)
        Public Dati() As String
        Public Indirizzo As Integer
    End Class

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: DbGen <source.txt> <file.db>")
            Return 2
        End If
        Try
            File.WriteAllBytes(args(1), Genera(File.ReadAllLines(args(0))))
            Return 0
        Catch ex As InvalidDataException
            Console.Error.WriteLine(args(0) & ": " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>The database file made from the source's lines.</summary>
    Function Genera(ByVal righe() As String) As Byte()
        Dim tipo As Integer = -1
        Dim versione As Integer = -1
        Dim livelli() As String = Nothing
        Dim etichette As New Dictionary(Of String, String())
        Dim radice As New Nodo
        Dim n As Integer = 0

        For Each r As String In righe
            n += 1
            r = r.Trim()
            If r = "" OrElse r.StartsWith("#") Then Continue For
            For Each ch As Char In r
                If AscW(ch) > 126 Then Throw New InvalidDataException("line " & n & ": only ASCII texts")
            Next
            Dim pu As Integer = r.IndexOf("="c)
            Dim pv As Integer = r.IndexOf(";"c)
            If pu > 0 AndAlso (pv < 0 OrElse pu < pv) Then
                Dim k As String = r.Substring(0, pu).Trim()
                Dim v As String = r.Substring(pu + 1).Trim()
                If k = "type" Then
                    tipo = CInt(v)
                ElseIf k = "version" Then
                    Dim mm() As String = v.Split("."c)
                    ' From type 10 the reader shows the version in tenths (25 is 2.5), below it as
                    ' high byte and low byte (&H0203 is 2.3).
                    versione = CInt(mm(0)) * If(tipo >= 10, 10, 256) + CInt(mm(1))
                ElseIf k = "levels" Then
                    livelli = v.Split(";"c)
                ElseIf k.StartsWith("labels.") AndAlso Array.IndexOf(Lingue, k.Substring(7)) >= 0 Then
                    etichette(k.Substring(7)) = v.Split(";"c)
                Else
                    Throw New InvalidDataException("line " & n & ": unknown setting " & k)
                End If
                Continue For
            End If

            If tipo < 0 OrElse versione < 0 OrElse livelli Is Nothing OrElse Not etichette.ContainsKey("EN") Then
                Throw New InvalidDataException("line " & n & ": type=, version=, levels= and labels.EN= come first")
            End If
            Dim c() As String = r.Split(";"c)
            If c.Length <> livelli.Length + etichette("EN").Length Then
                Throw New InvalidDataException("line " & n & ": " & (livelli.Length + etichette("EN").Length) & " fields expected")
            End If
            Dim g As UShort
            If Not UShort.TryParse(c(livelli.Length).Trim(), g) Then
                Throw New InvalidDataException("line " & n & ": the charge is a number of grams")
            End If
            Dim nodo As Nodo = radice
            For i As Integer = 0 To livelli.Length - 1
                Dim t As String = c(i).Trim()
                If t = "" Then Throw New InvalidDataException("line " & n & ": empty " & livelli(i))
                Dim f As Nodo = nodo.Figli.Find(Function(x) x.Testo = t)
                If f Is Nothing Then
                    f = New Nodo With {.Testo = t, .Padre = nodo}
                    nodo.Figli.Add(f)
                End If
                nodo = f
            Next
            If nodo.Dati IsNot Nothing Then Throw New InvalidDataException("line " & n & ": vehicle listed twice")
            nodo.Dati = New String(etichette("EN").Length - 1) {}
            For i As Integer = 0 To nodo.Dati.Length - 1
                nodo.Dati(i) = c(livelli.Length + i).Trim()
            Next
            ' The page goes on past the data level when a record has one row only (uDbase READFILEDATA).
            If Array.FindAll(nodo.Dati, Function(x) x <> "").Length < 2 Then
                Throw New InvalidDataException("line " & n & ": a vehicle needs two data values at least")
            End If
        Next
        If radice.Figli.Count = 0 Then Throw New InvalidDataException("no vehicles")
        For Each e As KeyValuePair(Of String, String()) In etichette
            If e.Value.Length <> etichette("EN").Length Then Throw New InvalidDataException("labels." & e.Key & ": " & etichette("EN").Length & " labels expected")
        Next

        ' Levels in breadth-first order (the first is the root's list), then the vehicles.
        Dim perLivello As New List(Of List(Of Nodo))
        perLivello.Add(New List(Of Nodo) From {radice})
        For i As Integer = 1 To livelli.Length
            Dim l As New List(Of Nodo)
            For Each p As Nodo In perLivello(i - 1)
                l.AddRange(p.Figli)
            Next
            perLivello.Add(l)
        Next
        Dim veicoli As List(Of Nodo) = perLivello(livelli.Length)
        perLivello.RemoveAt(livelli.Length)

        ' Texts of the value area: item texts, then data values.
        Dim testi As New List(Of String)
        Dim idTesto As Func(Of String, Integer) =
            Function(s As String) As Integer
                Dim i As Integer = testi.IndexOf(s)
                If i < 0 Then testi.Add(s) : i = testi.Count - 1
                If i > &H7FFF Then Throw New InvalidDataException("more than 32768 texts")
                Return i
            End Function

        Dim ptrSel As Integer = DIM_HEADER
        Dim ind As Integer = ptrSel + 2
        For Each l As List(Of Nodo) In perLivello
            For Each p As Nodo In l
                p.Indirizzo = ind
                ind += 6 + 6 * p.Figli.Count
            Next
        Next
        Dim ptrDati As Integer = ind
        For Each v As Nodo In veicoli
            v.Indirizzo = ind
            ind += 6 + 4 * Array.FindAll(v.Dati, Function(x) x <> "").Length
        Next

        Dim ms As New MemoryStream
        Dim w16 As Action(Of Integer) = Sub(x As Integer)
                                            ms.WriteByte(CByte((x >> 8) And &HFF))
                                            ms.WriteByte(CByte(x And &HFF))
                                        End Sub
        Dim w32 As Action(Of Integer) = Sub(x As Integer)
                                            w16((x >> 16) And &HFFFF)
                                            w16(x And &HFFFF)
                                        End Sub
        Dim wStr As Action(Of String) = Sub(s As String)
                                            For Each ch As Char In s
                                                ms.WriteByte(CByte(AscW(ch)))
                                            Next
                                            ms.WriteByte(0)
                                        End Sub

        ' Areas after the header: selection (levels), data records, then value and language areas.
        Dim corpo As New MemoryStream
        Dim h As MemoryStream = ms
        ms = corpo
        w16(livelli.Length)
        For Each l As List(Of Nodo) In perLivello
            For Each p As Nodo In l
                w16(p.Figli.Count)
                w32(If(p.Padre Is Nothing, 0, p.Padre.Indirizzo))
                For Each f As Nodo In p.Figli
                    w16(idTesto(f.Testo))
                    w32(f.Indirizzo)
                Next
            Next
        Next
        For Each v As Nodo In veicoli
            w16(CInt(UShort.Parse(v.Dati(0))))
            w16(Array.FindAll(v.Dati, Function(x) x <> "").Length)
            For i As Integer = 0 To v.Dati.Length - 1
                If v.Dati(i) = "" Then Continue For
                w16(&H8000 Or i)
                w16(idTesto(v.Dati(i)))
            Next
            w16(0)
        Next
        Dim ptrValori As Integer = DIM_HEADER + CInt(corpo.Length)
        For Each s As String In testi
            wStr(s)
        Next
        Dim ptrLingua As Integer = DIM_HEADER + CInt(corpo.Length)
        ' One block of labels per distinct language text, after the pointer table.
        Dim blocchi As New List(Of String())
        Dim ptrBlocco As Integer = ptrLingua + 2 + 4 * Lingue.Length
        Dim indBlocco As New List(Of Integer)
        w16(Lingue.Length)
        For Each lg As String In Lingue
            Dim e() As String = If(etichette.ContainsKey(lg), etichette(lg), etichette("EN"))
            Dim b As Integer = blocchi.IndexOf(e)
            If b < 0 Then
                blocchi.Add(e)
                indBlocco.Add(ptrBlocco)
                For Each s As String In e
                    ptrBlocco += s.Trim().Length + 1
                Next
                b = blocchi.Count - 1
            End If
            w32(indBlocco(b))
        Next
        For Each e() As String In blocchi
            For Each s As String In e
                wStr(s.Trim())
            Next
        Next

        ms = h
        Dim dimDb As Integer = DIM_HEADER + CInt(corpo.Length)
        w16(tipo)
        w16(versione)
        w32(dimDb)
        w32(DIM_HEADER)
        w32(ptrValori)
        w32(ptrSel)
        w32(ptrDati)
        w32(0)
        w32(0)
        w32(0)
        w32(ptrLingua)
        w32(0)
        corpo.WriteTo(ms)
        Return ms.ToArray()
    End Function
End Module
