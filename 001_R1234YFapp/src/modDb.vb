' Finds the reference database files next to the application, parses their big-endian binary
' layout into shared module state, and serves a level-by-level vehicle selection browse plus a
' diagnostic lookup from them. db_GetDBList fills gauDbIds, and db_ReadHeader must then run on the
' chosen file so that uHead's area pointers and the uLevel array exist before db_DbScroll, the
' app_Read* helpers or db_Read_AreaDiagnostica are called. Those helpers share uHead, uLevel,
' uList and uDati, and each call overwrites what the previous one left there. All text is stored
' as zero-separated strings that ReadMsg fetches by index, either from the values area or from the
' language area when a 16-bit id has its 0x8000 bit set.
Imports System.IO
Imports System.Runtime.InteropServices
Imports R1234YFapp.modLingue
Imports R1234YFapp.modApp
Module modDb
    ''' <summary>
    ''' Tells db_DbScroll what to load: FORWARD and BACKWARD rebuild an item list for a level, and
    ''' DATA reads the leaf record that a chosen item points to.
    ''' </summary>
    Public Enum DBAUTO_NEXTLVL
        FORWARD = 0
        BACKWARD = 1
        DATA = 2
    End Enum
#Region "Const"
    ''' <summary>
    ''' Bare file names; every lookup prefixes them with App.strPath.
    ''' </summary>
    Public Const NF_DBEU As String = "dbecold.db"
    Public Const NF_DBEU_1234YF As String = "dbecold1234yf.db"
    Public Const NF_DBAU As String = "dbaustralia.db"
    Public Const NF_DBTRUCK As String = "dbtruck.db"

#End Region
#Region "Database"
    Public Enum GIDDB
        EU = 0
        AU = 1
        TR = 2
        UNKNOWN = 3
        last = 4
    End Enum
    ''' <summary>
    ''' One entry per database file found by db_GetDBList; idmenu is not set there.
    ''' </summary>
    Public Structure GUDT_DB
        Public id As GIDDB
        Public strNf As String
        Public strDes As String
        Public idmenu As Integer
        Public copyright As Boolean
    End Structure
    ''' <summary>
    ''' Rebuilt from index 0 by db_GetDBList with ReDim Preserve, so after a call it holds exactly
    ''' the databases found, in discovery order; it stays unassigned if nothing was ever found.
    ''' </summary>
    Public gauDbIds As GUDT_DB()
    Public gblnDbOnLine As Boolean = False
    Public gidDbSel As Integer = -1
    ''' <summary>
    ''' Full path of the selected database; db_DbScroll and db_Read_AreaDiagnostica open this file
    ''' on every call.
    ''' </summary>
    Public gstrNfDb As String
    Public ias As Integer = -1
    Public gblnDbPersonalSelected As Boolean = False
    Public gblnDbAutoSelected As Boolean = False
    ''' <summary>
    ''' Seven slots, indexed by IDCLI.CLIENTE through IDCLI.CARICA (0..6).
    ''' </summary>
    Public gastrCliente(6) As String
    Public astr() As String

    ''' <summary>
    ''' Native routine that ReadMsg calls for each message of a database whose TypeDB is 10 or more,
    ''' passing the string, a key built from TypeDB and VersioneDB, and the string length.
    ''' </summary>
    <DllImport("1234YFlib.dll", EntryPoint:="I007crypt")> _
    Private Sub I007crypt(ByVal s As String, ByVal Id As UInteger, ByVal slen As UInteger)
    End Sub

    ''' <summary>
    ''' Returns True when at least one database was registered. With gblnRefrigerantType False it
    ''' probes the European, truck and Australian files in that order; with it True only the 1234YF
    ''' European file is considered. That order matters, because DataBaseAutoEnable reads the header
    ''' of entry 0.
    ''' </summary>
    Public Function db_GetDBList() As Boolean
        Dim blnRC As Boolean = False
        Dim i As Integer = -1
        If gblnRefrigerantType = False Then
            If File.Exists(App.strPath & NF_DBEU) Then
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.EU
                gauDbIds(i).strNf = NF_DBEU
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Europeo)
                gauDbIds(i).copyright = True
            ElseIf File.Exists(App.strPath & "dbecold.dba") Then
                ' if protected database present rename database extension in standard one
                File.Move(App.strPath & "dbecold.dba", App.strPath & NF_DBEU)
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.EU
                gauDbIds(i).strNf = NF_DBEU
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Europeo)
                gauDbIds(i).copyright = True
            End If

            If File.Exists(App.strPath & NF_DBTRUCK) Then
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.TR
                gauDbIds(i).strNf = NF_DBTRUCK
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Truck)
                gauDbIds(i).copyright = False
            End If

            If File.Exists(App.strPath & NF_DBAU) Then
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.AU
                gauDbIds(i).strNf = NF_DBAU
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Australia)
                gauDbIds(i).copyright = False
            End If
        Else
            If File.Exists(App.strPath & NF_DBEU_1234YF) Then
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.EU
                gauDbIds(i).strNf = NF_DBEU_1234YF
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Europeo) & " 1234YF"
                gauDbIds(i).copyright = False
            ElseIf File.Exists(App.strPath & "dbecold1234yf.dba") Then
                ' if protected database present rename database extension in standard one
                File.Move(App.strPath & "dbecold1234yf.dba", App.strPath & NF_DBEU_1234YF)
                i += 1
                ReDim Preserve gauDbIds(i)
                gauDbIds(i).id = GIDDB.EU
                gauDbIds(i).strNf = NF_DBEU_1234YF
                gauDbIds(i).strDes = lng_Gets(IDS.DB_Europeo) & " 1234YF"
                gauDbIds(i).copyright = False
            End If
        End If
        ' i is the last filled index, so -1 means no file was found.
        blnRC = IIf(i > -1, True, False)
        Return blnRC
    End Function
    ''' <summary>
    ''' The first 44 bytes of a database are two UInt16 and ten UInt32 values (4 + 10*4), all
    ''' big-endian. numLivelliSelAuto, numLingue and ptrLingua are read later from the areas those
    ''' pointers address.
    ''' </summary>
    Public Structure UDT_DBHEADER
        Public TypeDB As UInt16
        Public VersioneDB As UInt16
        Public DimDB As UInt32
        Public DimAreaPtr As UInt32
        Public ptrAreaMSGValori As UInt32
        Public ptrAreaSelezioneAuto As UInt32
        Public ptrAreaDatiAuto As UInt32
        Public ptrAreaDiagnostica_1105 As UInt32
        Public ptrAreaDiagnostica As UInt32
        Public ptrAreaEsiti As UInt32
        Public ptrAreaMSGLingua As UInt32
        Public ptrTblBlockMsg As UInt32

        Public numLivelliSelAuto As Short
        Public numLingue As UInt16
        Public ptrLingua As UInt32

    End Structure
    ''' <summary>
    ''' One entry per level of the selection tree: the number of items at that level and the pointer
    ''' stored alongside it as its parent.
    ''' </summary>
    Structure UDT_DBULEVEL
        Public TotVoci As UInt16
        Public PtrPadre As UInt32
    End Structure
    ''' <summary>
    ''' One list item: its message id in the values area, the file offset of its child level or data
    ''' record, and its resolved text.
    ''' </summary>
    Structure UDT_DBLIST
        Public id As UInt16
        Public ptr As UInt32
        Public str As String
    End Structure
    ''' <summary>
    ''' Leaf record: a load value, parallel description/value strings, and the index of the
    ''' diagnostic table used by db_Read_AreaDiagnostica.
    ''' </summary>
    Structure UDT_DBDATA
        Public intCarica As Integer
        Public astrDes() As String
        Public astrDat() As String
        Public IdTabellaDiagnostica As UInt16
    End Structure
    ''' <summary>
    ''' Shared state filled by db_ReadHeader and the app_Read* helpers; each new read replaces the
    ''' previous contents.
    ''' </summary>
    Public uHead As UDT_DBHEADER
    Public uLevel() As UDT_DBULEVEL
    Public uList() As UDT_DBLIST
    Public uDati As UDT_DBDATA

    ''' <summary>
    ''' Returns 0 on success, -1 when the file is shorter than the 44-byte header, or Err.Number on
    ''' an exception. The file is always closed in Finally. After the fixed header it follows the
    ''' selection-area pointer to read the level count, then the language-area pointer to pick the
    ''' message table for the current language.
    ''' </summary>
    Public Function db_ReadHeader(ByVal strF As String, ByVal idLngg As LNGG) As Integer
        Dim byteBuf() As Byte
        Dim rc As Integer = 0
        Dim fp As FileStream = Nothing
        Try
            Dim n As UInteger
            Dim c As Integer
            Dim indice As Integer
            Dim temp As UInteger
            fp = File.OpenRead(strF)
            ' Exit Try still runs Finally, so the stream is closed on this early exit.
            If fp.Length < 44 Then rc = -1 : Exit Try

            ReDim byteBuf(43)
            fp.Read(byteBuf, 0, 44)
            ' Big-endian 16-bit value: bytes 00 0B give 0*256 + 11 = 11.
            uHead.TypeDB = byteBuf(0) * 256 + byteBuf(1)
            uHead.VersioneDB = byteBuf(2) * 256 + byteBuf(3)
            indice = 4
            'Struttura area dati
            temp = 0
            ' Each 32-bit field is summed most significant byte first in UInteger temp, so bytes
            ' 00 01 02 03 give 0x00010203 = 66051. Offsets above Int32's range still fit.
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.DimDB = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.DimAreaPtr = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaMSGValori = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaSelezioneAuto = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaDatiAuto = temp
            indice += 4
            'Struttura area dati
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaDiagnostica_1105 = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaDiagnostica = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaEsiti = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrAreaMSGLingua = temp
            indice += 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrTblBlockMsg = temp
            indice += 4
            ' read area selezione automatica
            fp.Seek(uHead.ptrAreaSelezioneAuto, SeekOrigin.Begin)
            ReDim byteBuf(1)
            fp.Read(byteBuf, 0, 2)
            uHead.numLivelliSelAuto = byteBuf(0) * 256 + byteBuf(1)
            ' Sized to numLivelliSelAuto + 1 entries (indexes 0..count). app_ReadLevel writes
            ' uLevel(lvl), so lvl must stay within that bound.
            ReDim uLevel(uHead.numLivelliSelAuto)
            ' read area messaggi in lingua (lingue 1234YF database)
            fp.Seek(uHead.ptrAreaMSGLingua, SeekOrigin.Begin)
            ReDim byteBuf(1)
            fp.Read(byteBuf, 0, 2)
            indice = 0
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H100 : temp += n
            n = byteBuf(indice + 1) : n = n * &H1 : temp += n
            uHead.numLingue = temp
            indice += 2
            'cerco la lingua selezionata
            c = idLngg
            If gidLngg = LNGG.US Then c = 1
            If gidLngg = LNGG.EU Then c = 4
            If gidLngg = LNGG.CA Then c = 3

            If gidLngg = LNGG.CN Or gidLngg = LNGG.JP Or gidLngg = LNGG.KO Then
                c = 1
            End If

            ' The language area is a 2-byte count followed by 4-byte pointers, so entry c sits at
            ' ptrAreaMSGLingua + 2 + 4c; for example c = 3 gives offset +14.
            fp.Seek(uHead.ptrAreaMSGLingua + 2 + c * 4, SeekOrigin.Begin)
            ReDim byteBuf(3)
            fp.Read(byteBuf, 0, 4)
            indice = 0
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            uHead.ptrLingua = temp
            indice += 4

            ' Leaves uList with one empty item until a scroll call fills it.
            ReDim uList(0)
        Catch ex As Exception
            rc = Err.Number
        Finally
            If fp IsNot Nothing Then fp.Close()
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Returns the number of entries put in astr0, or -1 when anything fails; exceptions are
    ''' swallowed. id indexes the uList built by the previous call, and lvl is the uLevel slot being
    ''' loaded. For DATA, astr0 gets descriptions and astr1 the matching values.
    ''' </summary>
    Public Function db_DbScroll(ByVal come As DBAUTO_NEXTLVL, ByVal id As Integer, ByVal lvl As Integer, ByRef astr0() As String, ByRef astr1() As String) As Integer
        Dim cnt As Integer = -1
        Dim fp As FileStream = Nothing
        Try
            Dim rc As Integer
            Dim ptrLevel As UInteger
            Dim i As Integer
            fp = File.OpenRead(gstrNfDb)
            Select Case come
                Case DBAUTO_NEXTLVL.FORWARD
                    ' A pointer of 0 means the root level; app_ReadLevel and app_ReadVoceList map
                    ' it to ptrAreaSelezioneAuto + 2, skipping the level-count word.
                    ptrLevel = IIf(lvl = 0, 0, uList(id).ptr)
                    ' read area selezione automatica
                    rc = app_ReadLevel(fp, ptrLevel, lvl)
                    If rc > 0 Then Exit Try
                    rc = app_ReadVoceList(fp, uLevel(lvl).TotVoci, ptrLevel)
                    If rc > 0 Then Exit Try
                    ' A level with 0 items gives ReDim astr0(-1), an empty array, and the loop
                    ' does not run.
                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next
                    cnt = uLevel(lvl).TotVoci
                Case DBAUTO_NEXTLVL.BACKWARD
                    ' uList is rebuilt from the parent level (that level's count and the stored
                    ' PtrPadre) before uList(id).ptr is taken, so here id must index the parent's
                    ' items.
                    If lvl > 0 Then
                        rc = app_ReadVoceList(fp, uLevel(lvl - 1).TotVoci, uLevel(lvl).PtrPadre)
                        If rc > 0 Then Exit Try
                    End If

                    ptrLevel = If(lvl = 0, 0UI, uList(id).ptr)
                    ' read area selezione automatica
                    rc = app_ReadLevel(fp, ptrLevel, lvl)
                    If rc > 0 Then Exit Try
                    rc = app_ReadVoceList(fp, uLevel(lvl).TotVoci, ptrLevel)
                    If rc > 0 Then Exit Try
                    ReDim astr0(uLevel(lvl).TotVoci - 1)
                    For i = 0 To uLevel(lvl).TotVoci - 1
                        astr0(i) = uList(i).str
                    Next
                    cnt = uLevel(lvl).TotVoci
                Case DBAUTO_NEXTLVL.DATA
                    ' Reads a level header at the item's address into uLevel(lvl) and then parses
                    ' the data record at that same address.
                    rc = app_ReadLevel(fp, uList(id).ptr, lvl)
                    If rc > 0 Then Exit Try
                    rc = app_ReadData(fp, uList(id).ptr)
                    If rc > 0 Then Exit Try
                    astr0 = uDati.astrDes
                    astr1 = uDati.astrDat
                    cnt = uDati.astrDat.Length
            End Select
        Catch ex As Exception
        Finally
            If fp IsNot Nothing Then fp.Close()
        End Try
        Return cnt
    End Function

    ''' <summary>
    ''' Reads 6 bytes at the level address: a UInt16 item count and a UInt32 parent pointer, both
    ''' big-endian. Returns 0, or Err.Number after showing a message box; an lvl outside uLevel's
    ''' bounds ends up here.
    ''' </summary>
    Public Function app_ReadLevel(ByVal stream As FileStream, ByVal addrlevel As UInteger, ByVal intLvl As Integer) As Integer
        Dim byteBuf(5) As Byte
        Dim rc As Integer = 0
        Try
            Dim temp As UInteger
            Dim n As UInteger
            ' A level address of 0 selects the root, just past the 2-byte level count.
            Dim ptr As UInteger = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + 2, addrlevel)

            stream.Seek(ptr, SeekOrigin.Begin)
            stream.Read(byteBuf, 0, 6)
            uLevel(intLvl).TotVoci = byteBuf(0) * 256 + byteBuf(1)
            'su PC2007 non funziona la conversione su array
            'problema di Rotazione dovuta a MSB
            temp = 0
            n = byteBuf(2) : n = n * &H1000000 : temp += n
            n = byteBuf(3) : n = n * &H10000 : temp += n
            n = byteBuf(4) : n = n * &H100 : temp += n
            n = byteBuf(5) : temp += n
            uLevel(intLvl).PtrPadre = temp
        Catch ex As Exception
            rc = Err.Number
            MessageBox.Show("app_ReadLevel() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Scans forward byte by byte from base over zero-terminated strings and returns the string
    ''' with index quale (0-based). For example, bytes 41 42 00 43 44 00 with quale = 1 give "CD".
    ''' Cost grows with quale. Each byte becomes one character through Chr. The stream position is
    ''' left after the terminator, so callers re-seek before their next structured read.
    ''' </summary>
    Private Function ReadMsg(ByVal sin As FileStream, ByVal base As UInteger, ByVal quale As Integer) As String
        Dim bb As Byte

        sin.Seek(base, SeekOrigin.Begin)

        Dim MSG As String = ""
        Dim intIdx As Integer = 0
        Dim intLen As Integer = 0
        Dim str As String = ""
        Dim fl As Boolean = False
        Do Until fl
            bb = sin.ReadByte
            intLen += 1
            If bb = 0 Then
                intIdx += 1
                If intIdx > quale Then Exit Do
                Continue Do
            End If
            If intIdx = quale Then
                str += Chr(bb)
            End If
        Loop
        Dim t As UInteger = Len(str)
        ' Key example: TypeDB 10 and VersioneDB 12 give 10*65536 + 12 = 655372.
        If uHead.TypeDB >= 10 Then I007crypt(str, uHead.TypeDB * &H10000 + uHead.VersioneDB, t)
        MSG = str
        Return MSG
    End Function
    ''' <summary>
    ''' Items follow the 6-byte level header, 6 bytes each, so item i is at base + 6 + 6i (i = 2
    ''' gives +18). Each item holds a UInt16 message id and a 4-byte big-endian pointer. Returns 0,
    ''' or Err.Number after a message box.
    ''' </summary>
    Public Function app_ReadVoceList(ByVal stream As FileStream, ByVal quante As Integer, ByVal addrlevel As UInteger) As Integer
        Dim byteBuf(5) As Byte
        Dim ris As Integer = 0
        Try
            Dim temp As UInteger
            Dim b As Byte
            ' quante = 0 gives an empty uList and no reads.
            ReDim uList(quante - 1)
            For i As Integer = 0 To quante - 1
                temp = IIf(addrlevel = 0, uHead.ptrAreaSelezioneAuto + 2, addrlevel)
                ' Seeking on every pass is required because ReadMsg moves the stream to the
                ' message area.
                stream.Seek(temp + 6 + 6 * i, SeekOrigin.Begin)
                stream.Read(byteBuf, 0, 6)

                Dim ris_id As UInt16 = byteBuf(0) * 256 + byteBuf(1)
                uList(i).id = ris_id

                ' compatibilità cpu->floatbaloon
                b = byteBuf(2)
                ' The pointer bytes are reversed so that BitConverter, which reads little-endian
                ' on the usual hosts, yields the big-endian value: 00 00 12 34 becomes 34 12 00
                ' 00, which gives 0x1234.
                byteBuf(2) = byteBuf(5)
                byteBuf(5) = b
                b = byteBuf(3)
                byteBuf(3) = byteBuf(4)
                byteBuf(4) = b
                ' fine compatibilità
                uList(i).ptr = BitConverter.ToUInt32(byteBuf, 2)
                uList(i).str = ReadMsg(stream, uHead.ptrAreaMSGValori, uList(i).id)
            Next
        Catch ex As Exception
            ris = Err.Number
            MessageBox.Show("app_ReadVoceList() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return ris
    End Function
    ''' <summary>
    ''' Record layout at addrlevel: UInt16 load value, UInt16 count N, N pairs of UInt16
    ''' (description id, value id), then a UInt16 diagnostic table index. All of it is read
    ''' sequentially before any ReadMsg call, because ReadMsg moves the stream. Returns 0, or
    ''' Err.Number after a message box.
    ''' </summary>
    Public Function app_ReadData(ByVal stream As FileStream, ByVal addrlevel As UInteger) As Integer
        Dim byteBuf() As Byte
        Dim rc As Integer = 0
        Try
            Dim ris_idcarica As UInt16
            Dim m As Integer
            Dim ris_nMessaggio As UInt16
            Dim ris_maxMessaggio As UInt16
            Dim i As Integer
            Dim b As UInt16
            Dim temp As UInteger
            Dim stampa As Boolean
            Dim traduci As UInt16
            temp = addrlevel
            stream.Seek(temp, SeekOrigin.Begin)
            ReDim byteBuf(3)
            stream.Read(byteBuf, 0, 4)
            b = 0
            'traduzione byte array ->short->uint16
            m = byteBuf(0) : m = m * &H100 : b += m
            m = byteBuf(1) : m = m * &H1 : b += m
            ris_idcarica = b
            uDati.intCarica = ris_idcarica

            b = 0
            m = byteBuf(2) : m = m * &H100 : b += m
            m = byteBuf(3) : m = m * &H1 : b += m
            ris_nMessaggio = b
            ' ris_nMessaggio - 1 is computed as Integer, so N = 0 gives empty arrays and skips
            ' both loops.
            Dim ptrDescrizione(ris_nMessaggio - 1) As UInt16
            Dim ptrDatoVariabile(ris_nMessaggio - 1) As UInt16
            Dim conta As Integer = 0
            For i = 0 To ris_nMessaggio - 1
                ReDim byteBuf(3)
                stream.Read(byteBuf, 0, 4)
                'traduzione byte array ->short->uint16
                b = 0
                m = byteBuf(0) : m = m * &H100 : b += m
                m = byteBuf(1) : m = m * &H1 : b += m
                temp = b
                b = 0
                m = byteBuf(2) : m = m * &H100 : b += m
                m = byteBuf(3) : m = m * &H1 : b += m
                Dim temp2 As UInt16 = b
                ptrDescrizione(i) = temp
                ptrDatoVariabile(i) = temp2
            Next
            ReDim byteBuf(1)
            stream.Read(byteBuf, 0, 2)
            b = 0
            'traduzione byte array ->short->uint16
            m = byteBuf(0) : m = m * &H100 : b += m
            m = byteBuf(1) : m = m * &H1 : b += m
            uDati.IdTabellaDiagnostica = b

            ReDim uDati.astrDes(ris_nMessaggio - 1)
            ReDim uDati.astrDat(ris_nMessaggio - 1)
            Dim t As UInt16
            For i = 0 To uDati.astrDes.Length - 1
                temp = ptrDescrizione(i)
                traduci = ptrDatoVariabile(i)
                'legge eventuale msg form area lingua
                t = temp And &H7FFF
                stampa = IIf(t = temp, False, True)
                If stampa = True Then
                    temp = temp And &H7FFF
                    uDati.astrDes(i) = ReadMsg(stream, uHead.ptrLingua, temp)
                Else
                    uDati.astrDes(i) = ReadMsg(stream, uHead.ptrAreaMSGValori, temp)
                End If

                t = traduci And &H7FFF
                stampa = IIf(t = traduci, False, True)
                If stampa = True Then
                    traduci = traduci And &H7FFF
                    uDati.astrDat(i) = ReadMsg(stream, uHead.ptrLingua, traduci)
                Else
                    uDati.astrDat(i) = ReadMsg(stream, uHead.ptrAreaMSGValori, traduci)
                End If
            Next
        Catch ex As Exception
            rc = Err.Number
            MessageBox.Show("app_ReadData() Error " & Err.Number & vbCrLf & Err.Description)
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Works only on the standard European file; otherwise it returns Nothing, which is 0 here. It
    ''' scales the readings by 10, interpolates six limits for the ambient temperature from
    ''' diagnostic table Dato_TabellaDiagnostica, classifies HP, LP and fan, and uses that result to
    ''' fetch fault/remedy message pairs into astrF and astrR. Returns the pair count, or -1 on an
    ''' exception inside the Try.
    ''' </summary>
    Public Function db_Read_AreaDiagnostica(ByVal TAmbient As Single, ByVal HP As Single, ByVal LP As Single, ByVal Tventola As Single, ByVal Dato_TabellaDiagnostica As UInt16, ByRef astrF() As String, ByRef astrR() As String) As Integer


        If Path.GetFileName(gstrNfDb) <> NF_DBEU Then Return Nothing

        Dim rc As Integer
        Dim fp As FileStream
        Dim byteBuf() As Byte
        Dim tr(5) As Single
        Dim i, j As Integer
        Dim c As Integer
        Dim ris_nMessaggio As UInt16
        Dim ris_maxMessaggio As UInt16
        Dim stampa As Boolean
        Dim v As UInt16
        Dim traduci As UInt16
        Dim str As String
        Dim nullo As UInt16
        Dim esito(2) As Short
        Dim righe_trip, trovato_t As Short
        Dim trovato_i As Short
        Dim maxcol As UInt16
        Dim t As Short
        Dim trovato_p As Short
        Dim cont, riga_i, riga_p As Short
        Dim maxrighe As UInt16
        Dim diff_i_p, diff_i_t As Short
        Dim diff_i_val_t As Short
        Dim diff_p_val_t As Short
        Dim val_i As UInt16
        Dim val_p As UInt16
        Dim olde As UInt16
        Dim newe As UInt16
        Dim enne As UInt16
        Dim temp As UInteger
        Dim numTrip As Short
        Dim tempv As UInt16
        Dim ritardo As Short
        Dim n As UInteger
        Dim c1 As UInteger
        Dim idx As Short
        Dim cntr As Short
        Dim rowidx As Short
        Dim idValoreTT As UInt16
        Dim appo As UInt16
        Dim totLines As UInt16
        Dim totChars As UInt16
        Dim coId() As UInt16
        Dim ans() As UInt16
        Dim indice As Short
        Dim address As UInteger
        Dim indiceV As Short

        ' Opened outside the Try, so an open failure propagates to the caller.
        fp = File.OpenRead(gstrNfDb)

        Dim temperatura_ambiente As Short
        Dim hp_value As Short
        Dim lp_value As Short
        Dim ventola_value As Short

        ' Single to Short conversion rounds to the nearest integer: 23.5 °C becomes 235, in the
        ' same tenths as the table values.
        temperatura_ambiente = TAmbient * 10 'T ambiente
        hp_value = HP * 10
        lp_value = LP * 10
        ventola_value = Tventola * 10
        Try

            '---------------------------------------------------------------
            fp.Seek(uHead.ptrAreaDiagnostica, SeekOrigin.Begin)


            ' lettura intestazione area diagnostica
            ReDim byteBuf(7)
            fp.Read(byteBuf, 0, 8)
            ' Diagnostic header: UInt16 line count, UInt16 count of temperature breakpoints, then
            ' a UInt32 read into address, followed directly by the breakpoints.
            totLines = byteBuf(0) * &H100 + byteBuf(1)
            totChars = byteBuf(2) * &H100 + byteBuf(3)

            indice = 4
            temp = 0
            n = byteBuf(indice + 0) : n = n * &H1000000 : temp += n
            n = byteBuf(indice + 1) : n = n * &H10000 : temp += n
            n = byteBuf(indice + 2) : n = n * &H100 : temp += n
            n = byteBuf(indice + 3) : n = n * &H1 : temp += n
            address = temp

            ReDim byteBuf(totChars * 2 - 1)
            fp.Read(byteBuf, 0, totChars * 2)
            indice = 0
            ReDim coId(totChars - 1)

            ' The loop steps two bytes per pass (i += 1 plus Next), turning each pair into one
            ' big-endian breakpoint.
            For i = 0 To totChars * 2 - 1
                Dim t1 As UInt16
                t1 = byteBuf(i) * &H100 + byteBuf(i + 1)
                coId(indice) = t1
                i += 1
                indice += 1
            Next

            ' idx becomes the first breakpoint above the ambient value. With breakpoints 100, 200,
            ' 300, an ambient of 250 gives idx 2. An ambient equal to the last breakpoint is
            ' forced to the last index, and a value outside the range gives -1, so a usable idx is
            ' at least 1 and idx - 1 is valid.
            For i = 0 To indice - 1
                If temperatura_ambiente - coId(i) < 0 Then
                    idx = i
                    Exit For
                End If

            Next
            If temperatura_ambiente < coId(0) Or temperatura_ambiente > coId(indice - 1) Then idx = -1
            If temperatura_ambiente = coId(indice - 1) Then idx = indice - 1
            Dim rg(11) As UInt16
            ' Table pointers follow the breakpoints; D + 1 entries are read and the loop keeps
            ' only the last, so c ends up as table D's offset (D = 2 reads 12 bytes and uses bytes
            ' 8..11).
            ReDim byteBuf(((Dato_TabellaDiagnostica + 1) * 4) - 1)
            fp.Read(byteBuf, 0, ((Dato_TabellaDiagnostica + 1) * 4))
            For h As Integer = 0 To ((Dato_TabellaDiagnostica + 1) * 4) - 1
                temp = 0
                n = byteBuf(h + 0) : n = n * &H1000000 : temp += n
                n = byteBuf(h + 1) : n = n * &H10000 : temp += n
                n = byteBuf(h + 2) : n = n * &H100 : temp += n
                n = byteBuf(h + 3) : n = n * &H1 : temp += n
                c = temp
                h = h + 3
            Next
            fp.Seek(c, SeekOrigin.Begin)
            If idx <> -1 Then
                Dim deltaI As Short
                Dim deltaT As Short
                ' The table has six rows of totChars values. For each row, the value before column
                ' idx (kept in nullo) and the value at idx are stored as a pair, giving 12 entries
                ' in rg.
                For n1 As Integer = 0 To 5
                    ReDim byteBuf(totChars * 2 - 1)
                    fp.Read(byteBuf, 0, totChars * 2)
                    indice = 0
                    For i = 0 To totChars * 2 - 1
                        Dim t1 As UInt16
                        t1 = byteBuf(i) * &H100 + byteBuf(i + 1)
                        If indice = idx Then
                            rg(indiceV) = nullo
                            indiceV += 1
                            rg(indiceV) = t1
                            indiceV += 1
                        End If
                        nullo = t1
                        i += 1
                        indice += 1
                    Next
                Next
                indiceV = 0
                ' Linear interpolation per row. With breakpoints 200 and 300, ambient 250 and a
                ' row pair (100, 140): deltaI = 40*50 = 2000, deltaT = 100, so tr = 20 + 100 =
                ' 120. deltaI is a Short, so the product must fit in ±32767 or the method returns
                ' -1.
                For n1 As Integer = 0 To 11 Step 2
                    deltaI = (CInt(rg(n1 + 1)) - rg(n1)) * (temperatura_ambiente - coId(idx - 1))
                    deltaT = coId(idx) - coId(idx - 1)
                    tr(indiceV) = deltaI / deltaT + rg(n1)
                    indiceV += 1
                Next
                ' testa limiti
                If hp_value < tr(0) Then
                    esito(0) = 1
                ElseIf hp_value > tr(1) Then
                    esito(0) = 0
                Else
                    esito(0) = 2
                End If
                If lp_value < tr(2) Then
                    esito(1) = 1
                ElseIf lp_value > tr(3) Then
                    esito(1) = 0
                Else
                    esito(1) = 2
                End If
                If ventola_value < tr(4) Then
                    esito(2) = 1
                ElseIf ventola_value > tr(5) Then
                    esito(2) = 0
                Else
                    esito(2) = 2
                End If
            Else
                ' A temperature outside the table counts as below range for all three readings.
                esito(0) = 1
                esito(1) = 1
                esito(2) = 1
            End If


            fp.Seek(uHead.ptrAreaEsiti, SeekOrigin.Begin)


            ' The three codes form a string such as "210", which maps to 22. That many 4-byte
            ' pointers are read and the last is kept, so c1 is that combination's entry (88 bytes
            ' read, bytes 84..87 used).
            numTrip = app_Count_tripletta(esito(0).ToString & esito(1).ToString & esito(2).ToString)
            ReDim byteBuf(numTrip * 4 - 1)
            fp.Read(byteBuf, 0, numTrip * 4)
            indice = 0
            For h As Integer = 0 To numTrip * 4 - 1
                temp = 0
                n = byteBuf(h + 0) : n = n * &H1000000 : temp += n
                n = byteBuf(h + 1) : n = n * &H10000 : temp += n
                n = byteBuf(h + 2) : n = n * &H100 : temp += n
                n = byteBuf(h + 3) : n = n * &H1 : temp += n
                c1 = temp
                h = h + 3
                indice += 1
            Next
            fp.Seek(c1, SeekOrigin.Begin)
            ReDim byteBuf(1)
            fp.Read(byteBuf, 0, 2)
            ' Outcome record: a UInt16 count, then that many 4-byte pairs of message ids, unpacked
            ' into ans as 2*enne UInt16 values. cont starts from its default of 0.
            enne = byteBuf(0) * &H100 + byteBuf(1)
            ReDim byteBuf(enne * 4 - 1)
            fp.Read(byteBuf, 0, enne * 4)
            indice = 0
            ReDim ans(enne * 2 - 1)
            For indice = 0 To enne * 4 - 1
                ans(cont) = byteBuf(indice) * &H100 + byteBuf(indice + 1)
                cont += 1
                indice += 1
            Next
            ' cont \ 2 equals enne, so 3 pairs give arrays of 3. ReDim Preserve keeps any earlier
            ' caller contents within that size.
            ReDim Preserve astrF(cont \ 2 - 1)
            ReDim Preserve astrR(cont \ 2 - 1)
            c = 0
            ' ans alternates fault id and remedy id; i moves by two per pass and c counts the
            ' pairs. The 0x8000 rule picks the message area as in app_ReadData.
            For i = 0 To cont - 1
                traduci = ans(i)
                v = ans(i) And &H7FFF
                stampa = IIf(v = traduci, False, True)
                If stampa = True Then
                    traduci = traduci And &H7FFF
                    str = ReadMsg(fp, uHead.ptrLingua, traduci)
                Else
                    str = ReadMsg(fp, uHead.ptrAreaMSGValori, traduci)
                End If

                astrF(c) = str

                traduci = ans(i + 1)
                v = ans(i + 1) And &H7FFF
                stampa = IIf(v = traduci, False, True)
                If stampa = True Then
                    traduci = traduci And &H7FFF
                    str = ReadMsg(fp, uHead.ptrLingua, traduci)
                Else
                    str = ReadMsg(fp, uHead.ptrAreaMSGValori, traduci)
                End If

                astrR(c) = str
                i += 1
                c += 1
            Next


            fp.Close()
            Return c
        Catch ex As Exception

            fp.Close()
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Reads the three codes as a base-3 number plus one: "210" is 2*9 + 1*3 + 0 + 1 = 22, which
    ''' covers 1..27. Any other string falls through and returns 0; the caller only builds digits
    ''' 0..2.
    ''' </summary>
    Private Function app_Count_tripletta(ByVal trip As String) As Short

        Select Case trip
            Case "000"
                Return 1
            Case "001"
                Return 2
            Case "002"
                Return 3
            Case "010"
                Return 4
            Case "011"
                Return 5
            Case "012"
                Return 6
            Case "020"
                Return 7
            Case "021"
                Return 8
            Case "022"
                Return 9

            Case "100"
                Return 10
            Case "101"
                Return 11
            Case "102"
                Return 12
            Case "110"
                Return 13
            Case "111"
                Return 14
            Case "112"
                Return 15
            Case "120"
                Return 16
            Case "121"
                Return 17
            Case "122"
                Return 18

            Case "200"
                Return 19
            Case "201"
                Return 20
            Case "202"
                Return 21
            Case "210"
                Return 22
            Case "211"
                Return 23
            Case "212"
                Return 24
            Case "220"
                Return 25
            Case "221"
                Return 26
            Case "222"
                Return 27
        End Select

    End Function
#End Region
#Region "Cliente"
    ''' <summary>
    ''' Indexes into gastrCliente; last (7) equals the slot count.
    ''' </summary>
    Public Enum IDCLI
        CLIENTE = 0
        MARCA
        MODELLO
        TARGA
        KM
        VIN
        CARICA
        last
    End Enum
    ''' <summary>
    ''' Resets every slot, 0 through UBound (6), to an empty string.
    ''' </summary>
    Public Sub app_InitCliente()
        For i As Integer = 0 To UBound(gastrCliente)
            gastrCliente(i) = ""
        Next
    End Sub
#End Region
#Region "Utils"
    ''' <summary>
    ''' Only READ_PCODE is used in the shown code, as the gauDbIds index (0) in DataBaseAutoEnable.
    ''' </summary>
    Private Enum ABILITATION
        READ_PCODE = 0
        WRITE_PCODE = 1
        CHECK_CCODE = 2
        COMPARE_PCODE = 3
    End Enum
    ''' <summary>
    ''' Formats uHead.VersioneDB, not an argument; TypeDb only picks the format. At 10 or more the
    ''' value is split in decimal (23 gives "2.3"); below 10 it is split into high and low bytes
    ''' (0x0105 gives "1.5").
    ''' </summary>
    Public Function ShowDbVersion(ByVal TypeDb As UInt16) As String
        If TypeDb >= 10 Then
            Return lng_Gets(IDS.Versione_abilitata) & ": rel. " & uHead.VersioneDB \ 10 & "." & uHead.VersioneDB Mod 10
        Else
            Return lng_Gets(IDS.Versione_abilitata) & ": rel. " & uHead.VersioneDB \ &H100 & "." & uHead.VersioneDB Mod &H100
        End If
    End Function
    ''' <summary>
    ''' Calls SoftwareProtection with the current header's TypeDB and VersioneDB, pauses 2 s after
    ''' pumping messages, then reloads uHead from gauDbIds(0). It then calls SoftwareProtection
    ''' twice (modes 0 and 1) with a 19-space buffer, the low byte of TypeDB and VersioneDB \ 10,
    ''' and shows a timed notice. db_ReadHeader's return code is not examined, so only exceptions
    ''' lead to the False path.
    ''' </summary>
    Public Function DataBaseAutoEnable() As Boolean
        Try
            Dim strSn As String
            strSn = New String(" "c, 19)
            ' riempio la chiave di protezione con il tipo e la versione del database 
            Call SoftwareProtection("", 1, uHead.TypeDB, uHead.VersioneDB)
            Application.DoEvents()
            Call Threading.Thread.Sleep(2000)
            ' lettura chiave di protezione (serial number chiave crittografica)
            Call db_ReadHeader(App.strPath & gauDbIds(ABILITATION.READ_PCODE).strNf, gidLngg)

            ' Example arguments: TypeDB 0x010A gives 0x0A = 10, and VersioneDB 23 gives 2.
            Call SoftwareProtection(strSn, 0, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)
            Call SoftwareProtection(strSn, 1, uHead.TypeDB And &HFF, uHead.VersioneDB \ 10)
            app_MsgBox(True, MSGBOXTYP.INFO, "DataBase Enabled" & vbLf & ShowDbVersion(uHead.TypeDB), 2000, False, "")
            Application.DoEvents()
            Return True
        Catch ex As Exception
            app_MsgBox(True, MSGBOXTYP.ALARM, "DataBase error" & vbLf & "Enable error", 2000, False, "")
            Application.DoEvents()
            Return False
        End Try
    End Function
#End Region

End Module
