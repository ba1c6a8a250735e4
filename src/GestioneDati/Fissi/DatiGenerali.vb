' Holds fixed configuration values as small mutable classes: default file names for data archives,
' videos and executables, an opaque credential set keyed by a server enum, lists of component
' files and external feed addresses, and lookup tables for weather and horoscope. Values are set
' either in field initializers or in constructors, so each new instance starts from the same
' defaults and a setter changes only that instance. The array-backed classes expose positional
' indexers or Array properties with no bounds checks, so an out-of-range index raises the
' runtime's IndexOutOfRangeException. The table classes fill their arrays in the constructor, so
' the data is ready as soon as an instance exists.
Namespace GestioneDati.Fissi

    ''' <summary>
    ''' Default XML archive file names, given as bare names with no directory part; a setter
    ''' replaces a name for this instance only.
    ''' </summary>
    Public Class FileArchivi
        Private m_imp As String = "Imp.xml"
        Private m_pal As String = "Pal.xml"
        Private m_sch As String = "Sch.xml"
        Private m_meteo As String = "meteo.xml"

        Public Property Imp() As String
            Get
                Return m_imp
            End Get
            Set(ByVal value As String)
                m_imp = value
            End Set
        End Property

        Public Property Pal() As String
            Get
                Return m_pal
            End Get
            Set(ByVal value As String)
                m_pal = value
            End Set
        End Property

        Public Property Sch() As String
            Get
                Return m_sch
            End Get
            Set(ByVal value As String)
                m_sch = value
            End Set
        End Property

        Public Property Meteo() As String
            Get
                Return m_meteo
            End Get
            Set(ByVal value As String)
                m_meteo = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Default video file names; Meteo uses the same base name as FileArchivi.Meteo but with a
    ''' different extension, so the two must not be confused.
    ''' </summary>
    Public Class FileVideo
        Private m_news As String = "news.wmv"
        Private m_meteo As String = "meteo.wmv"
        Private m_oroscopo As String = "oroscopo.wmv"

        Public Property News() As String
            Get
                Return m_news
            End Get
            Set(ByVal value As String)
                m_news = value
            End Set
        End Property

        Public Property Meteo() As String
            Get
                Return m_meteo
            End Get
            Set(ByVal value As String)
                m_meteo = value
            End Set
        End Property

        Public Property Oroscopo() As String
            Get
                Return m_oroscopo
            End Get
            Set(ByVal value As String)
                m_oroscopo = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Executable file names; the Update default contains spaces, so any command line built from it
    ''' needs the path quoted.
    ''' </summary>
    Public Class FileExe
        Private m_update As String = "IO Promo 3 Viewer Updater.exe"
        Private m_resswitch As String = "ResSwitch.exe"

        Public Property Update() As String
            Get
                Return m_update
            End Get
            Set(ByVal value As String)
                m_update = value
            End Set
        End Property

        Public Property ResSwitch() As String
            Get
                Return m_resswitch
            End Get
            Set(ByVal value As String)
                m_resswitch = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A one-row by three-column table: column 0 is read through FTP, column 1 through User and
    ''' column 2 through Pass. The getters return the constructor's opaque strings unchanged, with
    ''' no decoding here.
    ''' </summary>
    Public Class CredenzialiCriptate
        ''' <summary>
        ''' Each enum value is also a row index into m_dati, so adding a member requires enlarging
        ''' the first dimension of m_dati, which currently allows only row 0.
        ''' </summary>
        Public Enum e_server As Byte
            e_archivioop = 0
        End Enum
        ''' <summary>
        ''' Bounds 0..0 by 0..2 give exactly one server row with three fields.
        ''' </summary>
        Private m_dati(0, 2) As String

        Public Sub New()
            ' Row e_archivioop is filled in column order 0, 1, 2, matching the FTP, User and Pass
            ' accessors.
            m_dati(e_server.e_archivioop, 0) = "<9::6:46798:99E9F9<:F95:465:4:I9F:6:F9E:;9I946995:3:56798:99E9F9<:F95:465:4:I9F:6:F9E:;9I946995:3:"
            m_dati(e_server.e_archivioop, 1) = "86<6D696:6<6;667798:;:897946F9::"
            m_dati(e_server.e_archivioop, 2) = "G:D6;6D6D9969:86"
        End Sub

        ''' <summary>
        ''' Because this is the Default property, indexing the instance directly, as
        ''' obj(e_server.e_archivioop), reads column 0.
        ''' </summary>
        Default Public Property FTP(ByVal ind As e_server) As String
            Get
                Return m_dati(ind, 0)
            End Get
            Set(ByVal value As String)
                m_dati(ind, 0) = value
            End Set
        End Property

        Public Property User(ByVal ind As e_server) As String
            Get
                Return m_dati(ind, 1)
            End Get
            Set(ByVal value As String)
                m_dati(ind, 1) = value
            End Set
        End Property

        Public Property Pass(ByVal ind As e_server) As String
            Get
                Return m_dati(ind, 2)
            End Get
            Set(ByVal value As String)
                m_dati(ind, 2) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Keeps two separate lists: an integer-indexed list of three files that can be walked with
    ''' Item and Count, and a two-file list addressed only through the e_componenti enum.
    ''' </summary>
    Public Class Componenti
        Public Enum e_componenti As Byte
            e_audio_zip = 0
            e_audio2_zip = 1
        End Enum
        ''' <summary>
        ''' Indexes 0 to 2 are valid, and Count returns 3, so a caller loops from 0 to Count() - 1.
        ''' </summary>
        Private m_comp_scorre() As String = New String() {"Ionic.Zip.dll", "clean.bat", "Manuale Impostazioni IO Promo 3 Viewer.pdf"}
        Private m_comp() As String = New String() {"Audio.zip", "Audio2.zip"}

        Default Public Property Item(ByVal ind As Integer) As String
            Get
                Return m_comp_scorre(ind)
            End Get
            Set(ByVal value As String)
                m_comp_scorre(ind) = value
            End Set
        End Property

        Public Function Count() As Integer
            Return m_comp_scorre.Length
        End Function

        ''' <summary>
        ''' The enum's Byte value is used directly as the array index, so e_audio2_zip (1) returns
        ''' "Audio2.zip"; enum members and array order must stay aligned.
        ''' </summary>
        Public Function Componente(ByVal _nome As e_componenti) As String
            Return m_comp(_nome)
        End Function
    End Class

    Public Class LinkEsterni
        ''' <summary>
        ''' The declared upper bound of 2 gives three slots. There is no Count member, so callers
        ''' must know that indexes run from 0 to 2.
        ''' </summary>
        Private m_link(2) As String

        Sub New()
            m_link(0) = "http://www.tgcom24.mediaset.it/rss/ultimissime.xml"
            m_link(1) = "http://www.rai.it/dl/portale/html/PublishingBlock-15c2c340-e282-473d-b944-661e818d667b-rss.xml"
            m_link(2) = "http://xml.corriereobjects.it/rss/homepage.xml"
        End Sub

        Default Public Property Link(ByVal ind As Integer) As String
            Get
                Return m_link(ind)
            End Get
            Set(ByVal value As String)
                m_link(ind) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Builds two lookup tables in the constructor. m_citta pairs a city name in column 0 with a
    ''' six-digit code string in column 1 on the same row, and m_codici holds one letter per
    ''' position.
    ''' </summary>
    Public Class TabelleMeteoOld
        ''' <summary>
        ''' Upper bound 47 gives 48 elements (0..47), while m_citta has 55 rows, so an index shared
        ''' between the two tables is valid here only up to 47.
        ''' </summary>
        Private m_codici(47) As String
        ''' <summary>
        ''' 55 rows (0..54) by 2 columns: 0 holds the name and 1 holds the code.
        ''' </summary>
        Private m_citta(54, 1) As String
        Private m_link As String = "http://weather.example/meteo.php"

        Public Property Link() As String
            Get
                Return m_link
            End Get
            Set(ByVal value As String)
                m_link = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the field's own array object, so changes made through it alter this instance's
        ''' table. Read elements with GetValue(row, col) or a cast to String(,). The setter's value
        ''' must convert to a two-dimensional String array, or the assignment fails at run time.
        ''' </summary>
        Public Property Citta() As Array
            Get
                Return m_citta
            End Get
            Set(ByVal value As Array)
                m_citta = value
            End Set
        End Property

        ''' <summary>
        ''' Like Citta, this hands out the live one-dimensional array. A value assigned through the
        ''' setter must convert to String().
        ''' </summary>
        Public Property Codici() As Array
            Get
                Return m_codici
            End Get
            Set(ByVal value As Array)
                m_codici = value
            End Set
        End Property

        ''' <summary>
        ''' The two loaders write different fields, so their order does not matter; both finish
        ''' before any property can be read.
        ''' </summary>
        Public Sub New()
            CaricaCitta()
            CaricaCodici()
        End Sub

        ''' <summary>
        ''' Fills every name in column 0 first and then every code in column 1. Row numbers tie the
        ''' two together, so row 11 pairs "Milano" with "718345", and inserting a city means
        ''' shifting both blocks the same way.
        ''' </summary>
        Private Sub CaricaCitta()
            m_citta(0, 0) = "Aosta"
            m_citta(1, 0) = "Imperia"
            m_citta(2, 0) = "Genova"
            m_citta(3, 0) = "La Spezia"
            m_citta(4, 0) = "Verbania"
            m_citta(5, 0) = "Cuneo"
            m_citta(6, 0) = "Torino"
            m_citta(7, 0) = "Alessandria"
            m_citta(8, 0) = "Pavia"
            m_citta(9, 0) = "Sondrio"
            m_citta(10, 0) = "Mantova"
            m_citta(11, 0) = "Milano"
            m_citta(12, 0) = "Bolzano"
            m_citta(13, 0) = "Trento"
            m_citta(14, 0) = "Belluno"
            m_citta(15, 0) = "Vicenza"
            m_citta(16, 0) = "Rovigo"
            m_citta(17, 0) = "Udine"
            m_citta(18, 0) = "Piacenza"
            m_citta(19, 0) = "Modena"
            m_citta(20, 0) = "Ferrara"
            m_citta(21, 0) = "Rimini"
            m_citta(22, 0) = "Lucca"
            m_citta(23, 0) = "Grosseto"
            m_citta(24, 0) = "Firenze"
            m_citta(25, 0) = "Livorno"
            m_citta(26, 0) = "Pesaro"
            m_citta(27, 0) = "Ascoli Piceno"
            m_citta(28, 0) = "Perugia"
            m_citta(29, 0) = "Rieti"
            m_citta(30, 0) = "Roma"
            m_citta(31, 0) = "Viterbo"
            m_citta(32, 0) = "Latina"
            m_citta(33, 0) = "Teramo"
            m_citta(34, 0) = "Chieti"
            m_citta(35, 0) = "Isernia"
            m_citta(36, 0) = "Caserta"
            m_citta(37, 0) = "Avellino"
            m_citta(38, 0) = "Salerno"
            m_citta(39, 0) = "Napoli"
            m_citta(40, 0) = "Foggia"
            m_citta(41, 0) = "Bari"
            m_citta(42, 0) = "Lecce"
            m_citta(43, 0) = "Potenza"
            m_citta(44, 0) = "Matera"
            m_citta(45, 0) = "Cosenza"
            m_citta(46, 0) = "Catanzaro"
            m_citta(47, 0) = "Reggio Calabria"
            m_citta(48, 0) = "Trapani"
            m_citta(49, 0) = "Ragusa"
            m_citta(50, 0) = "Messina"
            m_citta(51, 0) = "Caltanissetta"
            m_citta(52, 0) = "Olbia"
            m_citta(53, 0) = "Cagliari"
            m_citta(54, 0) = "Oristano"

            ' This block must follow the same row order as the names above, because nothing else
            ' links a code to its city.
            m_citta(0, 1) = "710203"
            m_citta(1, 1) = "716647"
            m_citta(2, 1) = "716085"
            m_citta(3, 1) = "716908"
            m_citta(4, 1) = "725759"
            m_citta(5, 1) = "714917"
            m_citta(6, 1) = "725003"
            m_citta(7, 1) = "709961"
            m_citta(8, 1) = "720060"
            m_citta(9, 1) = "724327"
            m_citta(10, 1) = "717803"
            m_citta(11, 1) = "718345"
            m_citta(12, 1) = "711089"
            m_citta(13, 1) = "725259"
            m_citta(14, 1) = "710848"
            m_citta(15, 1) = "725875"
            m_citta(16, 1) = "722112"
            m_citta(17, 1) = "725383"
            m_citta(18, 1) = "720279"
            m_citta(19, 1) = "718431"
            m_citta(20, 1) = "715399"
            m_citta(21, 1) = "721682"
            m_citta(22, 1) = "717458"
            m_citta(23, 1) = "716428"
            m_citta(24, 1) = "715496"
            m_citta(25, 1) = "717348"
            m_citta(26, 1) = "720190"
            m_citta(27, 1) = "710388"
            m_citta(28, 1) = "720187"
            m_citta(29, 1) = "721652"
            m_citta(30, 1) = "721943"
            m_citta(31, 1) = "726273"
            m_citta(32, 1) = "717055"
            m_citta(33, 1) = "724792"
            m_citta(34, 1) = "714007"
            m_citta(35, 1) = "716689"
            m_citta(36, 1) = "713081"
            m_citta(37, 1) = "710448"
            m_citta(38, 1) = "722232"
            m_citta(39, 1) = "719258"
            m_citta(40, 1) = "715550"
            m_citta(41, 1) = "710722"
            m_citta(42, 1) = "717162"
            m_citta(43, 1) = "721153"
            m_citta(44, 1) = "718113"
            m_citta(45, 1) = "714748"
            m_citta(46, 1) = "713572"
            m_citta(47, 1) = "721567"
            m_citta(48, 1) = "725194"
            m_citta(49, 1) = "721485"
            m_citta(50, 1) = "718268"
            m_citta(51, 1) = "711749"
            m_citta(52, 1) = "719475"
            m_citta(53, 1) = "711665"
            m_citta(54, 1) = "719586"
        End Sub

        ''' <summary>
        ''' Fills all 48 slots with single letters from "a" to "g"; no other member here reads or
        ''' maps them.
        ''' </summary>
        Private Sub CaricaCodici()
            m_codici(0) = "f"
            m_codici(1) = "f"
            m_codici(2) = "f"
            m_codici(3) = "f"
            m_codici(4) = "f"
            m_codici(5) = "g"
            m_codici(6) = "f"
            m_codici(7) = "g"
            m_codici(8) = "e"
            m_codici(9) = "e"
            m_codici(10) = "e"
            m_codici(11) = "e"
            m_codici(12) = "e"
            m_codici(13) = "g"
            m_codici(14) = "g"
            m_codici(15) = "g"
            m_codici(16) = "g"
            m_codici(17) = "e"
            m_codici(18) = "g"
            m_codici(19) = "g"
            m_codici(20) = "c"
            m_codici(21) = "c"
            m_codici(22) = "c"
            m_codici(23) = "d"
            m_codici(24) = "d"
            m_codici(25) = "d"
            m_codici(26) = "d"
            m_codici(27) = "d"
            m_codici(28) = "d"
            m_codici(29) = "b"
            m_codici(30) = "b"
            m_codici(31) = "a"
            m_codici(32) = "a"
            m_codici(33) = "a"
            m_codici(34) = "a"
            m_codici(35) = "e"
            m_codici(36) = "a"
            m_codici(37) = "f"
            m_codici(38) = "f"
            m_codici(39) = "f"
            m_codici(40) = "e"
            m_codici(41) = "g"
            m_codici(42) = "g"
            m_codici(43) = "g"
            m_codici(44) = "b"
            m_codici(45) = "f"
            m_codici(46) = "g"
            m_codici(47) = "f"
        End Sub
    End Class

    ''' <summary>
    ''' Exposes only Link, which has the same default as TabelleMeteoOld.Link; no constructor is
    ''' defined, so its array fields are not populated in this class.
    ''' </summary>
    Public Class TabelleMeteo
        Private m_codici(47) As String
        Private m_citta(54, 1) As String
        Private m_link As String = "http://weather.example/meteo.php"

        Public Property Link() As String
            Get
                Return m_link
            End Get
            Set(ByVal value As String)
                m_link = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds the twelve zodiac sign names in a 4-by-3 table filled by the constructor, together
    ''' with an overridable feed address.
    ''' </summary>
    Public Class TabelleOroscopo
        Private m_link As String = "http://it.horoscopofree.com/rss/horoscopofree-it.rss"
        ''' <summary>
        ''' Four rows (0..3) by three columns (0..2): the column selects the group of four signs and
        ''' the row selects the position within that group.
        ''' </summary>
        Private m_blocco(3, 2) As String

        Public Property Link() As String
            Get
                Return m_link
            End Get
            Set(ByVal value As String)
                m_link = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live table, so edits made through it affect this instance. A value assigned
        ''' through the setter must convert to String(,).
        ''' </summary>
        Public Property Segni() As Array
            Get
                Return m_blocco
            End Get
            Set(ByVal value As Array)
                m_blocco = value
            End Set
        End Property

        Public Sub New()
            CaricaSegni()
        End Sub

        ''' <summary>
        ''' The signs are stored in zodiac order down each column, so sign n (0..11) sits at (n Mod
        ''' 4, n \ 4); for example, n = 6 gives (2, 1), which holds "Bilancia".
        ''' </summary>
        Private Sub CaricaSegni()
            'prima fila corrisponde alla prima tabella
            '                   seconda tabella
            '                   terza tabella
            m_blocco(0, 0) = "Ariete"
            m_blocco(1, 0) = "Toro"
            m_blocco(2, 0) = "Gemelli"
            m_blocco(3, 0) = "Cancro"

            m_blocco(0, 1) = "Leone"
            m_blocco(1, 1) = "Vergine"
            m_blocco(2, 1) = "Bilancia"
            m_blocco(3, 1) = "Scorpione"

            m_blocco(0, 2) = "Sagittario"
            m_blocco(1, 2) = "Capricorno"
            m_blocco(2, 2) = "Aquario"
            m_blocco(3, 2) = "Pesci"
        End Sub
    End Class
End Namespace
