' Holds shared game state, the enums for screens, menu actions, tiles and sounds, and the text
' helpers the rest of the program calls. LoadTranslations reads a base text file and a
' per-language file, pairing their lines by a three-character key so that translations maps each
' base text to its translated text. Translate looks texts up in that map and reports each missing
' one once through LogAndShowMessage. LogAndShowMessage appends non-informational messages to a
' log file and can also show a message box. GzipCompress and GzipDecompress convert byte arrays to
' and from GZip form in memory.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.IO.Compression

Partial Friend Module Localization

    Friend Enum Screen As Byte
        Logo
        MainMenu
        MenuQuit
        Game
        Banka
        Bar
        Nemocnica
        Obchod
        TopScore
        Koniec
    End Enum

    Friend CurrentLanguage As String
    Friend LanguageSource As String
    Friend DebugMode As Boolean
    Friend Session As GameScreen
    Friend CurrentScreen As Screen
    Friend TileMap() As TileType
    Friend SpriteMap() As ItemKind
    Friend DepthUnit As String
    Friend FloorDepth As Integer
    Friend PlayerName As String
    Friend Mode As GameMode
    Friend HighScores() As ItemEntry
    Friend HasTranslations As Boolean
    Friend DialogOpen As Boolean
    Friend Status As GameStatus = GameStatus.None
    Friend Currency As String = StringResolver.GetString(258562840)
    Friend DebtLimit As Integer = -100
    ''' <summary>
    ''' Keyed by the base text itself, not by the three-character key, so callers pass the literal
    ''' base text to Translate.
    ''' </summary>
    Private translations As New Dictionary(Of String, String)
    ''' <summary>
    ''' Only the keys matter here; every value stored is String.Empty.
    ''' </summary>
    Private reportedMissing As New Dictionary(Of String, String)

    ''' <summary>
    ''' None is 0 and the members without values follow in declaration order, so NewGame is 1;
    ''' reordering members changes their numbers.
    ''' </summary>
    Friend Enum MenuAction As Byte
        None = 0

        NewGame
        Load
        Save
        Score
        Options
        Quit

        QuitYes
        QuitNo

        SellAll
        SellPT
        SellAU
        SellAG
        SellDiam

        BuyLopata
        BuyKrompac
        BuyVrtak
        BuyFakla
        BuyLampa
        BuyVedro
        BuyDynamit
        BuyElevator

        NemUplne
        HospitalDay
        NemOper

        BarPivo
        BarMimi
        BarMaso
        BarCondom
        BarNoc
    End Enum

    ''' <summary>
    ''' Members without explicit values count up from Empty = 0 to Obloha = 35, so Krompac = 36
    ''' continues the sequence. QuestionMark jumps to 48 and the three after it take 49 to 51. Nieco
    ''' is 57, and Null takes 255, the Byte maximum, outside all of these.
    ''' </summary>
    Friend Enum TileType As Byte
        Null = 255

        Empty = 0
        Dirt
        Ramik
        Sachta
        Elevator
        Podlaha
        Zaval
        Pramen
        Voda
        Rope
        Sopecny
        Pieskovec

        Platina
        Zlato
        Striebro

        Stena

        LogoBordel
        LogoBank
        Dvere
        LogoDrink
        LogoKoleso
        LogoKriz

        DvereSalon
        DvereObch
        DvereNemoc

        StrechaLeft
        Strecha
        StrechaRight
        Zachod
        Kaktus

        Hradlo

        OblakLeft
        Oblak
        OblakRight
        Vrana
        Obloha

        QuestionMark = 48
        VytahSpodok
        VytahTop
        VytahTopVonku

        Nieco = 57
        Krompac = 36
        Lopata = 37
        Vrtak = 38
        Fakla = 39
        Lampa = 40
        Vedro = 41
        Pumpa = 42
        Stvorlistok = 43
        Dynamit = 44

        Diamant = 45
        Prsten = 46
        Primak = 47

    End Enum

    Friend Enum SoundEffect As Integer
        Ouch
        DoorClose
        DoorOpen
        Hi
        KopPieskovec
        KopSopecny
        DigDirt
        MenuClick
        MenuMove

        Mineral
        NasielNieco
        NedaSa
        No
        Peniaze
        Pramen
        Splash
        Pumpuj

        Voda
        Drill
        Vybuch
        Vyhral
        Elevator

        Walk
        WalkOut

        Zaval
        Chime
    End Enum

    ''' <summary>
    ''' One element of the HighScores array: a score, a name and two flags.
    ''' </summary>
    Friend Structure ItemEntry
        Friend _score As Integer
        Friend _name As String
        Friend _isWinner As Boolean
        Friend _isNew As Boolean
    End Structure

    ''' <summary>
    ''' Writes the input through a GZipStream into a MemoryStream and copies the stream into a new
    ''' array. The GZipStream is opened with leaveOpen True, so disposing it writes out the
    ''' compressed data but leaves the MemoryStream readable from position 0.
    ''' </summary>
    Friend Function GzipCompress(ByVal data As Byte()) As Byte()
        Dim result As Byte()
        Dim zip As GZipStream
        Dim ms As New MemoryStream()
        zip = New GZipStream(ms, CompressionMode.Compress, True)
        zip.Write(data, 0, data.Length)
        zip.Dispose()
        ms.Position = 0
        result = New Byte(CInt(ms.Length)) {}
        ms.Read(result, 0, result.Length)
        ms.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Returns the decompressed bytes, or Nothing if anything in the block throws, including short
    ''' or malformed input.
    ''' </summary>
    Friend Function GzipDecompress(ByVal data As Byte()) As Byte()
        Dim ms As MemoryStream
        Dim result As Byte()
        Try
            ms = New MemoryStream(data)
            Dim buffer As Byte()
            Dim zip As New GZipStream(ms, CompressionMode.Decompress)
            Dim size As Integer
            Dim sizeBytes(3) As Byte
            ' The output size comes from four bytes starting five bytes before the end, read in
            ' machine byte order. The stream is then rewound so decompression starts at the
            ' beginning.
            ms.Position = ms.Length - 5
            ms.Read(sizeBytes, 0, 4)
            size = BitConverter.ToInt32(sizeBytes, 0)
            ms.Position = 0
            ' A size of 0 gives an empty buffer and the loop below does not run. A negative size
            ' makes this allocation throw, which the Catch turns into Nothing.
            buffer = New Byte(size - 1) {}
            ' One read may return only part of the data, so reading goes on until the buffer is
            ' full. A stream that ends before that is a failure.
            Dim done As Integer
            Do While done < size
                Dim count As Integer = zip.Read(buffer, done, size - done)
                If count = 0 Then Throw New EndOfStreamException()
                done += count
            Loop
            zip.Dispose()
            ms.Dispose()
            result = buffer
        Catch ex As Exception
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Critical and Exclamation get their own prefixes and any other style gets none. Every style
    ''' except Information is appended to the log file with a timestamp; showBox only controls the
    ''' message box.
    ''' </summary>
    Friend Sub LogAndShowMessage(ByVal message As String, ByVal style As MsgBoxStyle, ByVal showBox As Boolean)
        Dim prefix As String = String.Empty
        Try
            If style = MsgBoxStyle.Critical Then
                prefix = StringResolver.GetString(258562819)
            ElseIf style = MsgBoxStyle.Exclamation Then
                prefix = StringResolver.GetString(258562865)
            End If

            If style <> MsgBoxStyle.Information Then
                Dim writer As StreamWriter
                Dim logFile As New FileInfo(My.Application.Info.DirectoryPath & StringResolver.GetString(258562849) & My.Application.Info.AssemblyName & StringResolver.GetString(258562857))
                ' A log over 1,000,000 bytes is deleted first, so this message starts a new file
                ' instead of growing the old one.
                If logFile.Exists AndAlso logFile.Length > 1000000 Then
                    logFile.Delete()
                End If
                If Not logFile.Exists Then
                    writer = logFile.CreateText()
                Else
                    writer = logFile.AppendText()
                End If
                writer.WriteLine(Format(Now, StringResolver.GetString(258563026)) & StringResolver.GetString(258563020) & prefix & message)
                writer.Flush()
                writer.Close()
            End If

            If showBox Then
                MsgBox(message, style, StringResolver.GetString(258563457))
            End If
        Catch ex As Exception
            ' Any failure while logging or showing the message is reported in a critical box with
            ' the exception text, and that report is not logged.
            MsgBox(Translate(StringResolver.GetString(258563060)) & StringResolver.GetString(258563470) & ex.Message, MsgBoxStyle.Critical, StringResolver.GetString(258563457))
        End Try
    End Sub

    ''' <summary>
    ''' translations is cleared and HasTranslations reset first. An empty language, a missing base
    ''' file or a missing language file therefore all leave Translate returning texts unchanged.
    ''' </summary>
    Friend Sub LoadTranslations(ByVal language As String)
        Dim line As String
        Dim baseTexts As New Dictionary(Of String, String)

        HasTranslations = False
        translations.Clear()

        'ak nemame ziadny prefix retazec nepokracujeme
        If language = String.Empty Then
            Exit Sub
        End If

        Dim path As String = Application.StartupPath & StringResolver.GetString(258562973)
        If Not IO.File.Exists(path) Then
            LogAndShowMessage(StringResolver.GetString(258563000), MsgBoxStyle.Critical, True)
            Exit Sub
        End If

        Dim reader As StreamReader = IO.File.OpenText(path)

        'Read subor riadok po riadku
        Do
            ' Lines that are Nothing or blank, or that begin with an apostrophe, are skipped. For
            ' the rest, the key is the first three characters and the text starts at the fifth, so
            ' the fourth is a separator: a base line "001 Hello" gives key "001" and text "Hello".
            line = reader.ReadLine
            'Kontrola ci je riadok prazdny alebo nie, ci moze byt prvy znak komentar
            If (line Is Nothing = False) AndAlso Microsoft.VisualBasic.Left(line, 1) <> "'" AndAlso Trim(line) <> String.Empty Then
                Try
                    ' A repeated key in the base file makes Add throw. It is reported and skipped,
                    ' so the file is still closed below.
                    baseTexts.Add(Microsoft.VisualBasic.Left(line, 3), Microsoft.VisualBasic.Mid(line, 5))
                Catch ex As Exception
                    LogAndShowMessage(ex.Message, MsgBoxStyle.Critical, True)
                End Try
            End If
        Loop Until line Is Nothing

        'Zatvorime subor
        reader.Close()

        ' The language file path is built by placing the language name between two resolved path
        ' parts.
        path = Application.StartupPath & StringResolver.GetString(258562669) & language & StringResolver.GetString(258562591)

        ' Unlike a missing base file, a missing language file is not reported.
        If Not IO.File.Exists(path) Then
            Exit Sub
        End If

        reader = IO.File.OpenText(path)

        Do
            line = reader.ReadLine
            'Kontrola ci je riadok prazdny alebo nie, ci moze byt prvy znak komentar
            If (line Is Nothing = False) AndAlso Microsoft.VisualBasic.Left(line, 1) <> "'" AndAlso Trim(line) <> String.Empty Then
                'Vyhladanie kluca ktory som ziskal z Defaultnej looky
                Dim key As String = Microsoft.VisualBasic.Left(line, 3)
                ' With the base example above, a language line "001 Ahoj" stores
                ' translations("Hello") = "Ahoj". A key that is not in the base file is reported
                ' as out of sync and its line is dropped.
                If baseTexts.ContainsKey(key) Then
                    Try
                        ' Add throws when two base keys share the same text or a key repeats in
                        ' the language file. The error is shown and the first value is kept.
                        translations.Add(baseTexts(key), Microsoft.VisualBasic.Mid(line, 5))
                    Catch ex As Exception
                        LogAndShowMessage(ex.Message, MsgBoxStyle.Critical, True)
                    End Try
                Else
                    LogAndShowMessage(String.Format("Nesync prekladovy subor na pozicii '{0}'", key), MsgBoxStyle.Exclamation, True)
                End If
            End If
        Loop Until line Is Nothing

        'Zatvorime subor
        reader.Close()

        'Este skontrolujeme ci su dlzky equal
        If translations.Count <> baseTexts.Count Then
            ' If there are fewer translated pairs than base texts, for example 38 against 40, the
            ' gap is reported but the partial map is still used.
            LogAndShowMessage(vbTab & "Chyba v prekladovom subore!" & vbTab & String.Format("Velkost mapy sustrede cielovej: {0}, velkost mapy prekladu: {1}, velkost mapy prekladu cielovej: {2}", baseTexts.Count, language, translations.Count), MsgBoxStyle.Exclamation, True)
        End If
        ' Even a single translation turns on Translate's lookups and its reporting of missing
        ' texts.
        If translations.Count > 0 Then HasTranslations = True
    End Sub           'ReInicializacia LNG systemu

    ''' <summary>
    ''' Each missing text is reported once, because reportedMissing remembers it and
    ''' LoadTranslations does not clear it.
    ''' </summary>
    Friend Function Translate(ByVal text As String) As String
        ' Without loaded translations, each text is returned as is and nothing is reported.
        If HasTranslations Then
            If translations.ContainsKey(text) Then
                Return translations.Item(text)
            End If

            If Not reportedMissing.ContainsKey(text) Then
                reportedMissing.Add(text, String.Empty)
                ' The key is added to reportedMissing before this nested Translate call, so a
                ' missing format string recurses only one level and stops.
                LogAndShowMessage(String.Format(Translate("Chybajuci prefix: {0}"), text) & StringResolver.GetString(258563470) & LanguageSource, MsgBoxStyle.Critical, True)
            End If

            ' A text with no translation falls back to the input text itself.
            Return text
        End If

        Return text
    End Function

End Module
