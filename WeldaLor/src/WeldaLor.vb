' Loads one credit card statement chosen by the user into tables the caller passes in. It reads
' either the first sheet of an Excel workbook through an OLE DB provider or a comma- or
' tab-delimited text file, one line at a time. LoadFile drives everything: it clears the
' transaction and account tables, builds one transaction row per dated line, and calls addPayee to
' grow the payee table. It then writes one account row per account and currency and returns the
' date range and a multi-currency flag. getConnection picks the OLE DB provider for the Excel
' path, and the three regex fields cut payee text to column lengths. addPayee depends on
' payeeTable, which only LoadFile assigns, so LoadFile must run first.
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

''' <summary>
''' Implements the host's IBasicInterface contract through GetButton and LoadFile; addPayee and
''' GetEncoding are public helpers outside that contract. The instance keeps the payee table in a
''' field between LoadFile and addPayee, so a second LoadFile call replaces the table that addPayee
''' writes into.
''' </summary>
Public Class WeldaLor
    Implements IBasicInterface

    Public ownDialog As Boolean = True
    ''' <summary>
    ''' Reference to the caller's payee table, replaced on every LoadFile call. addPayee adds rows
    ''' to this same object, so new payees appear in the caller's table without being returned.
    ''' </summary>
    Dim payeeTable As DataTable = Nothing
    ''' <summary>
    ''' Matching ".{0,N}" at the start of a string always succeeds and yields its first N
    ''' characters, or fewer if a line break comes earlier, because "." stops at a newline. For
    ''' example, limit_32 on a 40-character name returns its first 32 characters, and on "AB" +
    ''' newline + "CD" it returns "AB".
    ''' </summary>
    Dim limit_32 As New Regex(".{0,32}")
    ''' <summary>
    ''' Used for postal codes: a 13-character value "ABCDEFGHIJKLM" is cut to "ABCDEFGHIJK".
    ''' </summary>
    Dim limit_11 As New Regex(".{0,11}")
    ''' <summary>
    ''' Used for the state or county value: "ABCDEFG" is cut to "ABCDE".
    ''' </summary>
    Dim limit_5 As New Regex(".{0,5}")

    ''' <summary>
    ''' Builds the host's toolbar button for this importer; nothing here loads data. The Tag carries
    ''' args("version") converted with CStr, so the dictionary must hold a "version" key or the
    ''' indexer throws KeyNotFoundException. The size stays at 140 by 35 because AutoSize is off,
    ''' and the text colour is set to Transparent.
    ''' </summary>
    Public Function GetButton(args As Dictionary(Of String, Object)) As ToolStripButton Implements IBasicInterface.GetButton

        Return New ToolStripButton With {.Text = "WeldaLor (UK)",
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .Tag = CStr(args("version")),
            .Size = New System.Drawing.Size(140, 35),
            .AutoSize = False,
            .ForeColor = Color.Transparent,
            .AutoToolTip = False}
    End Function

    ''' <summary>
    ''' Returns an unopened OleDbConnection for an Excel workbook, or Nothing when no suitable
    ''' provider is registered or anything throws. Providers are tried in a fixed order: the exact
    ''' ACE 12.0 name, then any other provider whose name starts with the ACE prefix, then Jet 4.0,
    ''' but only for a .xls path. The caller owns the returned connection and must open, close and
    ''' dispose it.
    ''' </summary>
    Private Function getConnection(ByVal filePath As String) As OleDbConnection

        Try
            ' Only the extension is used, for the Jet case. A path that FileInfo rejects throws
            ' here and lands in the empty Catch, so the method returns Nothing.
            Dim fInfo As FileInfo = New FileInfo(filePath)
            ' Lists the registered OLE DB providers by taking column 0, the provider name, from
            ' each row. The first test compares by exact string, so a name that differs only in
            ' case or spacing does not match it.
            Dim providers As List(Of String) = (From x As System.Data.DataRow In New OleDbEnumerator().GetElements().Rows Select CStr(x(0))).ToList()
            ' With HDR=NO the provider names the columns itself, and the header row arrives as an
            ' ordinary data row. LoadFile later drops that row because its first cell is not a
            ' date.
            If providers.Contains("Microsoft.ACE.OLEDB.12.0") Then
                Return New OleDbConnection(("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" _
                                + (filePath + ";Extended Properties=""Excel 12.0;HDR=NO;""")))
            ElseIf Not IsNothing((From x In providers Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault()) Then
                ' Any other ACE version is taken: the first one the enumerator lists, trimmed.
                ' This branch sets HDR=YES, so the provider uses the first sheet row as column
                ' names rather than data, and LoadFile never sees that row.
                Return New OleDbConnection(("Provider=" _
                                + ((From x In providers Where x.StartsWith("Microsoft.ACE.OLEDB") Select x).FirstOrDefault().Trim() + (";Data Source=" _
                                + (filePath + ";Extended Properties=""Excel 12.0;HDR=YES;""")))))
            ElseIf (fInfo.Extension.Equals(".xls", StringComparison.OrdinalIgnoreCase) _
                        AndAlso providers.Contains("Microsoft.Jet.OLEDB.4.0")) _
                        Then
                ' Jet is used only for the older .xls format, hence the extension test. IMEX=1
                ' asks the provider to return columns that mix types as text, which LoadFile then
                ' parses itself.
                Return New OleDbConnection(("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" _
                                + (filePath + ";Extended Properties=""Excel 8.0;HDR=NO;IMEX=1""")))

            End If
            ' Reached when no ACE provider exists and either the file is not .xls or Jet is not
            ' registered.
            Return Nothing
        Catch
        End Try

        ' Reached only after an exception was swallowed above; the caller cannot tell this case
        ' apart from the no-provider case.
        Return Nothing
    End Function

    ''' <summary>
    ''' Asks the user for a statement file and loads it into args("table"). It returns Nothing on
    ''' cancel, on an Excel connection problem, or when no transaction row could be built. The table
    ''' must already have the columns Date, FITID, TRNTYPE, Currency, Memo, Payee, Reference,
    ''' Amount, Rate and Account, with the date at column position 1; valueDate is filled only if
    ''' that column exists. args("accounts") receives one six-value row per account and currency.
    ''' Rows that fail are skipped, and their error messages are counted and shown together at the
    ''' end.
    ''' </summary>
    Public Function LoadFile(args As Dictionary(Of String, Object)) As Dictionary(Of String, Object) Implements IBasicInterface.LoadFile

        ' The caller's table is filled in place; the returned dictionary holds only summary
        ' values.
        Dim dt As DataTable = DirectCast(args("table"), DataTable)
        Dim fpath As String = CStr(args("filePath"))
        ' Read as the default currency but replaced by "GBP" once a file is chosen, so the
        ' caller's value never reaches a row.
        Dim cur As String = CStr(args("currency"))
        ' Cleared and refilled with per-account totals; it needs at least six columns in the order
        ' used when those rows are built near the end.
        Dim acDt As DataTable = DirectCast(args("accounts"), DataTable)
        Dim defAC As String = CStr(args("defAccount"))
        ' The label is rewritten as lines are read, then set to an error text or to "Ready ..." at
        ' the end.
        Dim progressBox As ToolStripStatusLabel = DirectCast(args("progress"), ToolStripStatusLabel)
        ' Counts rows per transaction date so each row gets a sequence number in its FITID. It is
        ' local, so numbering starts at 1 again on every load. Keys are whole Date values, so two
        ' dates that differ only in time of day keep separate counters.
        Dim dtFITID As New Dictionary(Of Date, Integer)
        ' Stored in the field before any row is parsed, because addPayee runs during parsing and
        ' reads only the field.
        payeeTable = DirectCast(args("payeeTable"), DataTable)
        ' Maps each distinct exception message to the number of rows that raised it. Lines skipped
        ' for a wrong field count or a non-date first cell never reach it.
        Dim ErrorDict As New Dictionary(Of String, Integer)
        ' The Using disposes the dialog on every exit path, including the early Return statements
        ' inside it.
        Using dialog As OpenFileDialog = New OpenFileDialog With {
                .Title = "Select Galtatia Credit Card File",
                .Filter = "Galtatia Credit Card File (*.csv,*.txt,*.tsv,*.xls,*.xlsx)|*.csv;*.txt;*.tsv;*.xls;*.xlsx"}

            If (dialog.ShowDialog() = DialogResult.OK) Then
                ' The tables are cleared only after a file is chosen. On cancel nothing is
                ' loaded and Nothing is returned.
                dt.Rows.Clear()
                acDt.Rows.Clear()
                ' Fallback currency for every row whose amount text does not contain exactly one
                ' known currency symbol. It is also the currency used directly when the text file
                ' carries every expected header.
                cur = "GBP"
                Dim csvData As String() = Nothing
                Dim row As DataRow = Nothing
                ' tDate is shared across rows and is also reused for the posting date when
                ' valueDate is filled. After a row it may therefore hold something other than that
                ' row's transaction date.
                Dim tDate As Date = Nothing
                Dim trnAmount As Decimal = 0
                ' Lookup from the text of the code column (index 9) to a description, used for
                ' Memo. Keys must stay unique: the collection initializer calls Add, which throws
                ' on a repeated key, and this line is outside any Try. LoadFile would then end
                ' with an exception after both tables were already cleared. Descriptions may
                ' repeat.
                Dim tDescDict As New Dictionary(Of String, String) From {
                    {"742", "VETERINARY SERVICES"},
                    {"763", "AGRICULTURAL CO-OPERATIVE"},
                    {"780", "LANDSCAPING & HORTICULTURAL"},
                    {"1111", "TEST DESC"},
                    {"1520", "GENERAL CONTRACTORS"},
                    {"1711", "HEATING, PLUMBING"},
                    {"1731", "ELECTRICAL CONTRACTORS"},
                    {"1740", "MASONRY, STONEWORK"},
                    {"1750", "CARPENTRY"},
                    {"1761", "ROOFING & SIDING"},
                    {"1771", "CONTRACTORS-CONCRETE WORK"},
                    {"1799", "SPECIAL TRADE CONTRACTORS"},
                    {"2741", "MISCELLANEOUS PUBLISHING & PRINTING"},
                    {"2791", "TYPESETTING,PLATE MAKING,&RELATED SRVS"},
                    {"2842", "SPECIALTY CLEANING,POLISHING,SANITATION"},
                    {"3000", "UNITED AIR"},
                    {"3001", "AMERICAN AIR"},
                    {"3002", "PAN AMERICAN"},
                    {"3003", "EASTERN"},
                    {"3004", "TWA AIRLINE"},
                    {"3005", "BRITISH AIRWAYS"},
                    {"3006", "JAL AIRLINE"},
                    {"3007", "AIR FRANCE"},
                    {"3008", "LUFTHANSA"},
                    {"3009", "AIR CANADA"},
                    {"3010", "KLM AIRLINE"},
                    {"3011", "AEROFLOT"},
                    {"3012", "QUANTAS AIR"},
                    {"3013", "ALITALIA AIR"},
                    {"3014", "SAUDIA AIR"},
                    {"3015", "SWISS INTERNATIONAL AIR"},
                    {"3016", "SAS AIRLINE"},
                    {"3017", "SAA AIRWAYS"},
                    {"3018", "VARIG AIR"},
                    {"3020", "AIR-INDIA"},
                    {"3021", "AIR ALGERIE"},
                    {"3022", "PHILIPP AIR"},
                    {"3023", "MEXICANA AIR"},
                    {"3024", "PAKISTAN AIR"},
                    {"3025", "AIR NZ"},
                    {"3026", "AIR EMIRATES AIRLINES"},
                    {"3027", "UTA AIRLINE"},
                    {"3028", "AIR MALTA"},
                    {"3029", "SN BRUSSELS AIRLINES"},
                    {"3030", "AERO ARGENT"},
                    {"3031", "OLYMPIC AIR"},
                    {"3032", "EL AL AIR"},
                    {"3033", "ANSETT AIR"},
                    {"3034", "AUSTRAL AIR"},
                    {"3035", "TAP AIRLINE"},
                    {"3036", "VASP AIR"},
                    {"3037", "EGYPTAIR"},
                    {"3038", "KUWAIT AIR"},
                    {"3039", "AVIANCA AIR"},
                    {"3040", "GULF AIR"},
                    {"3041", "BALKAN AIR"},
                    {"3042", "FINNAIR"},
                    {"3043", "AER LINGUS"},
                    {"3044", "AIR LANKA"},
                    {"3045", "NIGERIA AIR"},
                    {"3046", "CRUZEIRO AIR"},
                    {"3047", "THY AIRLINE"},
                    {"3048", "AIR MAROC"},
                    {"3049", "TUNIS AIR"},
                    {"3050", "ICELANDAIR"},
                    {"3051", "AUSTRIAN AIR"},
                    {"3052", "LANCHILE AIR"},
                    {"3053", "AVIACO AIR"},
                    {"3054", "LADECO AIR"},
                    {"3055", "LAB AIRLINE"},
                    {"3057", "E/W AIRL"},
                    {"3058", "DELTA AIR"},
                    {"3059", "REPUBLIC"},
                    {"3060", "NORTHWESTAIR"},
                    {"3061", "CONTINENTAL"},
                    {"3062", "WESTERNA"},
                    {"3063", "US AIRWAYS"},
                    {"3064", "BRANIFF AIR"},
                    {"3065", "AIRINTER"},
                    {"3066", "SOUTHWESTAIR"},
                    {"3067", "VANGUARD AIRLINES"},
                    {"3069", "A EUROPE"},
                    {"3070", "PSA"},
                    {"3071", "AIR BC"},
                    {"3073", "AIR CAL"},
                    {"3075", "SINGAPOREAIR"},
                    {"3076", "AEROMEXIC0"},
                    {"3077", "THAI AIRWAYS"},
                    {"3078", "CHINA AIRLINE"},
                    {"3079", "JETSTAR AIRWAYS"},
                    {"3082", "KOREAN AIR"},
                    {"3083", "AIR AFRIQUE"},
                    {"3084", "EVA AIRLINES"},
                    {"3085", "EMPIREAIR"},
                    {"3087", "METRO AIR"},
                    {"3088", "CROATIA AIRLINES"},
                    {"3089", "TRANSAER0"},
                    {"3090", "UNI AIRWAYS CORPORATION"},
                    {"3092", "MIDWAY AIR"},
                    {"3094", "ZAMBIA AIR"},
                    {"3095", "WARDAIR"},
                    {"3096", "AIR ZIMBABWE"},
                    {"3097", "SPANAIR"},
                    {"3098", "AIR NIUGINI"},
                    {"3099", "CATHAYPACAIR"},
                    {"3100", "MALAY AIR"},
                    {"3102", "IBERIA AIR"},
                    {"3103", "GARUDA AIR"},
                    {"3105", "PIEDMONT"},
                    {"3106", "BRAATHENSAIR"},
                    {"3110", "WINGS AIR"},
                    {"3111", "BRMIDLANDAIR"},
                    {"3112", "WINDWRDISAIR"},
                    {"3115", "TOWER AIR"},
                    {"3117", "VIASA AIR"},
                    {"3118", "VALLEY AIR"},
                    {"3125", "TAN AIRLINE"},
                    {"3126", "TALAIR"},
                    {"3127", "TACAINTL AIR"},
                    {"3129", "SURINAM AIR"},
                    {"3130", "SUNWORLD AIR"},
                    {"3132", "FRONTIER AIRLINES"},
                    {"3133", "SUNBELT AIR"},
                    {"3135", "SUDAN AIR"},
                    {"3136", "QATAR AIRWAYS"},
                    {"3137", "SINGLETONAIR"},
                    {"3138", "SIMMONS AIR"},
                    {"3141", "SEAIRALA"},
                    {"3143", "SCENIC AIR"},
                    {"3144", "VIRGINATLAIR"},
                    {"3145", "SAN JUAN AIR"},
                    {"3146", "LUXAIR"},
                    {"3148", "AIR LITTORAL SA"},
                    {"3151", "AIR ZAIRE"},
                    {"3154", "PRINCEVILLEAIR"},
                    {"3156", "GO FLY,LTD"},
                    {"3159", "PBA AIRLINE"},
                    {"3161", "A.N.A. AIR"},
                    {"3163", "NE INTL"},
                    {"3164", "NORONTAIR"},
                    {"3165", "NY HELI"},
                    {"3167", "AEROCONTINENTE"},
                    {"3170", "MT COOK AIR"},
                    {"3171", "CANADIAN AIR"},
                    {"3172", "NATIONAIR"},
                    {"3174", "JETBLUE AIRWAYS"},
                    {"3175", "MIDEAST AIR"},
                    {"3176", "METROFLT AIR"},
                    {"3177", "MESABA AVIAT"},
                    {"3178", "MESA AIR"},
                    {"3180", "WESTJET AIRLINES"},
                    {"3181", "MALEV AIR"},
                    {"3182", "LOT AIRLINE"},
                    {"3183", "OMAN AVIATION SERVICES"},
                    {"3184", "LIAT AIRLINE"},
                    {"3185", "LAV AIRLINE"},
                    {"3186", "LAP AIRLINE"},
                    {"3187", "LACSA AIR"},
                    {"3188", "VIRGIN EXPRESS"},
                    {"3190", "JUGOSLAV AIR"},
                    {"3191", "ISLAND AIR"},
                    {"3192", "IRAN AIR"},
                    {"3193", "INDIAN AIR"},
                    {"3195", "HOLIDAY AIR"},
                    {"3196", "HAWAIIAN AIR"},
                    {"3197", "HAVASU AIR"},
                    {"3198", "HARBOR AIR"},
                    {"3199", "SAM AIRLINE"},
                    {"3200", "GUYANA AIR"},
                    {"3203", "GOLDPAC AIR"},
                    {"3204", "FREEDOM AIR"},
                    {"3206", "CHINA EASTERN AIRLINES"},
                    {"3207", "EMPRESAE"},
                    {"3211", "NORWEGIAN AIR SHUTTLE"},
                    {"3212", "DOMINICA AIR"},
                    {"3213", "MALMO AVIATION"},
                    {"3215", "DANAIRSERV"},
                    {"3216", "CUMBERLNDAIR"},
                    {"3217", "CSA AIRLINE"},
                    {"3218", "CROWN AIR"},
                    {"3219", "COPA AIRLINE"},
                    {"3220", "COMP FAU AIR"},
                    {"3221", "TAME AIRLINE"},
                    {"3222", "COMMAND AIR"},
                    {"3223", "COMAIR"},
                    {"3226", "SKYWAYS AIR"},
                    {"3228", "CAYMANAIR"},
                    {"3229", "SAETA AIR"},
                    {"3231", "SAHSA AIR"},
                    {"3233", "CAPITOL AIR"},
                    {"3234", "BWIA AIRLINE"},
                    {"3235", "BROCKWAY AIR"},
                    {"3236", "AIR ARABIA AIRLINES"},
                    {"3238", "BEMIDJI AIR"},
                    {"3239", "BARHARBORAIR"},
                    {"3240", "BAHAMASAIR"},
                    {"3241", "AVIATECA AIR"},
                    {"3242", "AVENSA AIR"},
                    {"3243", "AUST AIRSERV"},
                    {"3245", "EASYJET AIRLINES"},
                    {"3246", "RYANAIR"},
                    {"3247", "GOL AIRLINES"},
                    {"3248", "TAM AIRLINES"},
                    {"3251", "ALOHA AIR"},
                    {"3252", "ALM AIRLINE"},
                    {"3253", "AMERWESTAIR"},
                    {"3254", "U.S. AIR SHUTTLE"},
                    {"3256", "ALASKA AIR"},
                    {"3259", "AMERICAN TRANS AIR"},
                    {"3260", "SPIRIT AIRLINES"},
                    {"3263", "MISCELLANEOUS AND SPECIALTY RETAIL"},
                    {"3266", "AIR SEYCH"},
                    {"3267", "AIR PANAMA"},
                    {"3268", "AIR PACIFIC"},
                    {"3273", "RICA HOTELS"},
                    {"3275", "AIR NEVADA"},
                    {"3276", "AIR MIDWEST"},
                    {"3277", "AIR MADAG"},
                    {"3279", "AIR LA"},
                    {"3280", "AIR JAMAICA"},
                    {"3281", "AIR DJIB"},
                    {"3282", "AIR DJIBOUTI"},
                    {"3284", "AEROVIRGINIS"},
                    {"3285", "AEROPERU"},
                    {"3286", "AERONICARAG"},
                    {"3287", "AEROCOACH AV"},
                    {"3291", "ARIANA AIR"},
                    {"3292", "CYPRUS AIR"},
                    {"3293", "EQUATORIANA"},
                    {"3294", "ETHIOPIAN AIR"},
                    {"3295", "KENYA AIR"},
                    {"3297", "TAROM AIR"},
                    {"3298", "AIRMAURITIUS"},
                    {"3299", "LAUDA AIR"},
                    {"3351", "AFFILIATED AUTO RENTAL"},
                    {"3352", "AMERICAN INTL RENT-A-CAR"},
                    {"3353", "BROOKS RENT-A-CAR"},
                    {"3354", "ACTION AUTO RENTAL"},
                    {"3355", "SIXT CAR RENTAL"},
                    {"3356", "FAIRWAY RENT A CAR"},
                    {"3357", "HERTZ"},
                    {"3358", "OLINS CAR RENTAL"},
                    {"3359", "PAYLESS CAR RENTAL"},
                    {"3360", "SNAPPY CAR RENTAL"},
                    {"3361", "AIRWAYS RENT-A-CAR"},
                    {"3362", "ALTRA AUTO RENTAL"},
                    {"3363", "UNICAR"},
                    {"3364", "AGENCY RENT-A-CAR"},
                    {"3365", "AMER RENTAL SYSTEM"},
                    {"3366", "BUDGET RENT-A-CAR"},
                    {"3367", "FLITEWAY RENT- A- CAR"},
                    {"3368", "HOLIDAY RENT-A-CAR"},
                    {"3369", "OPLYMPIC TRANSPORT"},
                    {"3370", "RENT-A-WRECK"},
                    {"3371", "WINSTON CAR RENTAL"},
                    {"3372", "WINSTON CAR RENTAL"},
                    {"3373", "SUN AUTO RENTALS"},
                    {"3374", "ACCENT RENT-A-CAR"},
                    {"3375", "COMPACT RENT A CAR"},
                    {"3376", "AJAX RENT-A-CAR"},
                    {"3377", "FLORIDA AUTO RENTAL"},
                    {"3378", "GOLDEN WEST RENT"},
                    {"3379", "HOSTARENT-A-CAR"},
                    {"3380", "TRIANGLE RENT-A-CAR"},
                    {"3381", "EUROP CAR"},
                    {"3382", "COMPACTS ONLY"},
                    {"3383", "ATESA"},
                    {"3384", "TRANSMONDE LOCATION"},
                    {"3385", "TROPICAL RENT-A-CAR"},
                    {"3386", "SHOWCASE RENTAL CARS"},
                    {"3387", "ALAMO RENT-A-CAR"},
                    {"3388", "MERCHANTS RENT-A-CAR"},
                    {"3389", "AVIS RENT-A-CAR"},
                    {"3390", "DOLLAR RENT-A-CAR"},
                    {"3391", "EUROPE BY CAR"},
                    {"3392", "GENWAY CAR RENTAL"},
                    {"3393", "NATIONAL CAR RENTAL"},
                    {"3394", "KEMWELL GROUP RENT-A-CAR"},
                    {"3395", "THRIFTY CAR RENTAL"},
                    {"3396", "TILDEN RENT-A-CAR"},
                    {"3397", "FORMOST EURO-CAR"},
                    {"3398", "ECONO-CAR RENT-A-CAR"},
                    {"3399", "AMEREX RENT-A-CAR"},
                    {"3400", "AUTO HOST CAR RENTALS"},
                    {"3401", "ALL ISLAND RENT-A-CAR"},
                    {"3402", "MARSANS INTL TRAVEL"},
                    {"3403", "TRAVL-CAR"},
                    {"3404", "MAUI CAR RENTAL"},
                    {"3405", "ENTERPRISE R-A-C"},
                    {"3406", "GRAYHOUND RENT A CAR"},
                    {"3407", "AZTEC RENT A CAR"},
                    {"3408", "ALOHA RENT A CAR"},
                    {"3409", "GENERAL RENT-A-CAR"},
                    {"3410", "GRAY LINE RENT A CAR"},
                    {"3411", "ATLANTA RENT-A-CAR"},
                    {"3412", "A-1 RENT-A-CAR"},
                    {"3413", "HALF PRICE RNT-A-CAR"},
                    {"3414", "GODFREY NATL RENT-A-CAR"},
                    {"3415", "SWAN NATIONAL"},
                    {"3416", "GUY SALMON"},
                    {"3417", "CENTRAL"},
                    {"3418", "MATTEI"},
                    {"3419", "ALPHA RENT-A-CAR"},
                    {"3420", "ANSA INTL RENT-A-CAR"},
                    {"3421", "ALLSTATE RENT-A-CAR"},
                    {"3422", "PAIGE RENT-A-CAR"},
                    {"3423", "AVCAR RENT-A-CAR"},
                    {"3424", "LMS RENTALS CANADA"},
                    {"3425", "AUTOMATE RENT-A-CAR"},
                    {"3426", "MITCHELL SELF-DRIVE"},
                    {"3427", "AVON RENT-A-CAR"},
                    {"3428", "CAREY RENT-A-CAR"},
                    {"3429", "INSURANCE RENT-A-CAR"},
                    {"3430", "MAJOR RENT-A-CAR"},
                    {"3431", "REPLACEMENT RENT-A-CAR"},
                    {"3432", "RESERVE RENT-A-CAR"},
                    {"3433", "UGLY DUCKLING RENT-A-CAR"},
                    {"3434", "USA RENT-A-CAR"},
                    {"3435", "VALUE RENT-A-CAR"},
                    {"3436", "AUTOHANSA RENT-A-CAR"},
                    {"3437", "CITE RENT-A-CAR"},
                    {"3438", "INTERENT RENT-A-CAR"},
                    {"3439", "MILLEVILLE RENT-A-CAR"},
                    {"3440", "VIA ROUTE RENT-A-CAR"},
                    {"3441", "ADVANTAGE RENT-A-CAR"},
                    {"3500", "REGAL 8 INNS"},
                    {"3501", "HOLIDAY INNS"},
                    {"3502", "BEST WESTERN HOTELS"},
                    {"3503", "STARWOOD HOTELS&RESORTS/KAPALUA BAY HOTE"},
                    {"3504", "HILTON HOTELS"},
                    {"3505", "FORTE HOTELS"},
                    {"3506", "GOLDEN TULIP HOTELS"},
                    {"3507", "FRIENDSHIP INNS"},
                    {"3508", "QUALITY INNS"},
                    {"3509", "MARRIOTT"},
                    {"3510", "DAYS INNS"},
                    {"3511", "ARABELLA HOTELS"},
                    {"3512", "INTER-CONTINENTAL HOTELS"},
                    {"3513", "WESTIN HOTELS"},
                    {"3514", "AMERISUITES"},
                    {"3515", "RODEWAY INNS"},
                    {"3516", "LA QUINTA MOTOR INNS"},
                    {"3517", "AMERICANA HOTELS"},
                    {"3518", "SOL HOTELS"},
                    {"3519", "PULLMAN INTL"},
                    {"3520", "MERIDIEN HOTELS"},
                    {"3521", "ROYAL LAHAINA RESORTS"},
                    {"3522", "TOKYO HOTEL"},
                    {"3523", "PENINSULA HOTEL"},
                    {"3524", "WELCOMGROUP HOTELS"},
                    {"3525", "DUNFEY HOTELS"},
                    {"3526", "PRINCE HOTELS"},
                    {"3527", "DOWNTOWNER-PASSPORT HOTEL"},
                    {"3528", "THUNDERBIRD HOTELS"},
                    {"3529", "CP HOTELS"},
                    {"3530", "RENAISSANCE HOTELS"},
                    {"3531", "KAUAI COCONUT BEACH RESORT"},
                    {"3532", "EMBASSY VACATION RESORT"},
                    {"3533", "HOTEL IBIS"},
                    {"3534", "SOUTHERN PACIFIC HOTELS"},
                    {"3535", "HILTON INTERNATIONALS"},
                    {"3536", "AMFAC HOTELS"},
                    {"3537", "ANA HOTEL"},
                    {"3538", "CONCORDE HOTELS"},
                    {"3539", "SUMMERFIELD SUITES HOTELS"},
                    {"3540", "IBEROTEL HOTELS"},
                    {"3541", "HOTEL OKURA"},
                    {"3542", "ROYAL HOTELS"},
                    {"3543", "FOUR SEASONS HOTELS"},
                    {"3544", "CIGA HOTELS"},
                    {"3545", "SHANGRI-LA INTL"},
                    {"3546", "SIERRA SUITES HOTELS"},
                    {"3547", "KOKUSAI KOGYO COMPANY"},
                    {"3548", "HOTELES MELIA"},
                    {"3549", "AUBERGE DES GOVERNEURS"},
                    {"3550", "REGAL 8 INNS"},
                    {"3551", "MIRAGE HOTEL AND CASIN0"},
                    {"3552", "COAST HOTELS"},
                    {"3553", "PARK INNS INTRNTL"},
                    {"3554", "PINEHURST RESORT"},
                    {"3555", "TREASURE ISLAND HOTEL AND CASIN0"},
                    {"3556", "BARTON CREEK RESORT"},
                    {"3557", "MANHATTAN EAST SUITE HOTELS"},
                    {"3558", "JOLLY HOTELS"},
                    {"3559", "THISTLE HOTELS"},
                    {"3560", "DAI-ICHI-HOTELS INTL"},
                    {"3561", "GOLDEN NUGGET"},
                    {"3562", "COMFORT INNS"},
                    {"3563", "JOURNEY'S END MOTELS"},
                    {"3564", "SAM'S TOWN HOTEL AND CASIN0"},
                    {"3565", "RELAX INNS"},
                    {"3566", "GARDEN PLACE HOTEL"},
                    {"3567", "SOHO GRAND HOTEL"},
                    {"3568", "LADBROKE HOTELS"},
                    {"3569", "TRIBECA GRAND HOTEL"},
                    {"3570", "FORUM HOTELS"},
                    {"3571", "GRAND WAILEA RESORT"},
                    {"3572", "MIYAKO HOTELS"},
                    {"3573", "SANDMAN HOTELS"},
                    {"3574", "VENTURE INNS"},
                    {"3575", "VAGABOND HOTELS"},
                    {"3576", "LA QUINTA RESORT"},
                    {"3577", "MANDARIN ORIENTAL HOTEL"},
                    {"3578", "FRANKENMOUTH BAVARIAN"},
                    {"3579", "HOTEL MERCURE"},
                    {"3580", "HOTEL DEL CORONAD0"},
                    {"3581", "DELTA HOTEL"},
                    {"3582", "CALIFORNIA HOTEL AND CASIN0"},
                    {"3583", "SAS HOTELS"},
                    {"3584", "PRINCESS HOTELS"},
                    {"3585", "HUNGAR HOTELS"},
                    {"3586", "SOKOS HOTELS"},
                    {"3587", "DORAL HOTELS"},
                    {"3588", "HELMSLEY HOTELS"},
                    {"3589", "DORAL GOLF RESORT"},
                    {"3590", "FAIRMONT HOTELS"},
                    {"3591", "SONESTA HOTELS"},
                    {"3592", "OMNI HOTELS"},
                    {"3593", "CUNARD HOTELS"},
                    {"3594", "ARIZONA BILTMORE"},
                    {"3595", "HOSPITALITY INNS"},
                    {"3596", "WYNN LAS VEGAS"},
                    {"3597", "RIVERSIDE RESORT HOTEL CASIN0"},
                    {"3598", "REGENT INTL"},
                    {"3599", "PANNONIA HOTELS"},
                    {"3600", "BOULEVARDE HOTELS"},
                    {"3601", "SEBEL TOWN HOUSE HTL"},
                    {"3602", "REGENCY HOTEL"},
                    {"3603", "NOAH'S HOTEL"},
                    {"3604", "CREST INTERNAT'L"},
                    {"3605", "PARK ROYAL"},
                    {"3606", "MINDIL BEACH HOTEL"},
                    {"3607", "CHATEAU (PERTH)"},
                    {"3608", "DON HOTEL (DARWIN)"},
                    {"3609", "3EW ESPLANDE HOTEL"},
                    {"3610", "WREST POINT HOTEL"},
                    {"3611", "LAUNCESTON FED. CLUB"},
                    {"3612", "MOVENPICK HOTELS"},
                    {"3613", "HOMESTEAD MOTOR INNS"},
                    {"3614", "GAZEBO HOTELS"},
                    {"3615", "TRAVELODGE"},
                    {"3616", "GATEWAY CHAIN"},
                    {"3617", "MENZIES"},
                    {"3618", "MANLY PACIFIC INTL"},
                    {"3619", "WINDSOR HOTEL"},
                    {"3620", "BINION'S HORSESHOE CLUB"},
                    {"3622", "MERLIN HOTELS"},
                    {"3623", "DORINT HOTELS"},
                    {"3624", "LADY LUCK HOTEL AND CASIN0"},
                    {"3625", "HOTEL UNIVERSALE"},
                    {"3626", "KING EDWARD HOTEL"},
                    {"3627", "VALHALLA INNS"},
                    {"3628", "EXCALIBUR HOTEL AND CASIN0"},
                    {"3629", "DAN HOTELS"},
                    {"3630", "SUN INTERNATIONAL"},
                    {"3631", "SLEEP INN"},
                    {"3632", "STARHOTELS"},
                    {"3633", "RANK HOTEL"},
                    {"3634", "SWISSOTEL"},
                    {"3635", "RESO HOTELS"},
                    {"3636", "SAROVA HOTELS"},
                    {"3637", "RAMADA INNS"},
                    {"3638", "HOWARD JOHNSON"},
                    {"3639", "MOUNT CHARLOTTE THISTLE"},
                    {"3640", "HYATT HOTELS"},
                    {"3641", "SOFITEL HOTELS"},
                    {"3642", "NOVOTEL HOTELS"},
                    {"3643", "STEIGENBERGER HOTELS"},
                    {"3644", "ECONO LODGES"},
                    {"3645", "QUEENS MOAT HOUSES"},
                    {"3646", "SWALLOW HOTELS"},
                    {"3647", "HUSA HOTELS"},
                    {"3648", "DE VERE HOTELS"},
                    {"3649", "RADISSON HOTELS"},
                    {"3650", "RED ROOF INNS"},
                    {"3651", "IMPERIAL LONDON HOTEL"},
                    {"3652", "EMBASSY HOTELS"},
                    {"3653", "PENTA HOTELS"},
                    {"3654", "LOEWS HOTELS"},
                    {"3655", "SCANDIC HOTELS"},
                    {"3656", "SARA HOTELS"},
                    {"3657", "OBEROI HOTELS"},
                    {"3658", "OTANI HOTELS"},
                    {"3659", "TAJ HOTELS INTERNATIONAL"},
                    {"3660", "KNIGHTS INNS"},
                    {"3661", "METROPOLE HOTELS"},
                    {"3662", "CIRCUS CIRCUS HOTEL AND CASIN0"},
                    {"3663", "HOTELES EL PRESIDENTE"},
                    {"3664", "FLAG INN"},
                    {"3665", "HAMPTON INNS"},
                    {"3666", "STAKIS HOTELS"},
                    {"3667", "LUXOR HOTEL AND CASIN0"},
                    {"3668", "MARITIM HOTELS"},
                    {"3669", "EL DORADO HOTEL AND CASIN0"},
                    {"3670", "ARCADE HOTELS"},
                    {"3671", "ARCTIA HOTELS"},
                    {"3672", "CAMPANILE HOTELS"},
                    {"3673", "IBUSZ HOTELS"},
                    {"3674", "RANTASIPI HOTELS"},
                    {"3675", "INTERHOTEL CEDOK"},
                    {"3676", "MONTE CARLO HOTEL AND CASIN0"},
                    {"3677", "CLIMAT DE FRANCE HOTELS"},
                    {"3678", "CUMULUS HOTELS"},
                    {"3679", "SILVER LEGACY HOTEL AND CASIN0"},
                    {"3680", "HOTEIS OTHAN"},
                    {"3681", "ADAMS MARK HOTELS"},
                    {"3682", "SAHARA HOTEL AND CASIN0"},
                    {"3683", "BRADBURY SUITES"},
                    {"3684", "BUDGET HOST INN"},
                    {"3685", "BUDGETEL HOTELS"},
                    {"3686", "SUISSE CHALET"},
                    {"3687", "CLARION HOTELS"},
                    {"3688", "COMPRI HOTELS"},
                    {"3689", "CONSORT HOTELS"},
                    {"3690", "COURTYARD BY MARRIOTT"},
                    {"3691", "DILLON INNS"},
                    {"3692", "DOUBLETREE HOTELS"},
                    {"3693", "DRURY INNS"},
                    {"3694", "ECONOMY INNS OF AMERICA"},
                    {"3695", "EMBASSY SUITES"},
                    {"3696", "EXEL INNS"},
                    {"3697", "FAIRFIELD HOTELS"},
                    {"3698", "HARLEY HOTELS"},
                    {"3699", "MIDWAY MOTOR LODGE"},
                    {"3700", "MOTEL 6"},
                    {"3701", "LA MANSION DEL RI0"},
                    {"3702", "THE REGISTRY HOTEL"},
                    {"3703", "RESIDENCE INNS"},
                    {"3704", "ROYCE HOTELS"},
                    {"3705", "SANDMAN INNS"},
                    {"3706", "SHILO INNS"},
                    {"3707", "SHONEY'S INNS"},
                    {"3708", "VIRGIN RIVER HOTEL AND CASIN0"},
                    {"3709", "SUPER 8 MOTELS"},
                    {"3710", "THE RITZ CARLTON HOTELS"},
                    {"3711", "FLAG INNS (AUSTRALIA)"},
                    {"3712", "BUFFALO BILL'S HOTEL AND CASIN0"},
                    {"3713", "QUALITY PACIFIC HOTEL"},
                    {"3714", "FOUR SEASONS HOTEL (AUSTRALIA)"},
                    {"3715", "FAIRFIELD INN"},
                    {"3716", "CARLTON HOTELS"},
                    {"3717", "CITY LODGE HOTELS"},
                    {"3718", "KAROS HOTELS"},
                    {"3719", "PROTEA HOTELS"},
                    {"3720", "SOUTHERN SUN HOTELS"},
                    {"3721", "CONRAD HOTELS"},
                    {"3722", "WYNDHAM HOTELS"},
                    {"3723", "RICA HOTELS"},
                    {"3724", "INTER NOR HOTELS"},
                    {"3725", "SEA PINES RESORT"},
                    {"3726", "RIO SUITES"},
                    {"3727", "BROADMOOR HOTELS"},
                    {"3728", "BALLY'S HOTEL/CASIN0"},
                    {"3729", "JOHN ASCUGGAS NUGGET"},
                    {"3730", "MGM GRAND HOTEL"},
                    {"3731", "HARRAHS HOTEL/CASIN0"},
                    {"3732", "OPRYLAND HOTEL"},
                    {"3733", "BOCA RATON RESORT"},
                    {"3734", "HARVEY/BRITOL HOTELS"},
                    {"3735", "MASTERS ECONOMY INNS"},
                    {"3736", "COLORADO BELLE/EDGEWATER RESORT"},
                    {"3737", "RIVIERA HOTEL AND CASIN0"},
                    {"3738", "TROPICANA RESORT & CASIN0"},
                    {"3739", "WOODSIDE HOTELS & RESORTS"},
                    {"3740", "MARRIOTT/TOWN PLACE SUITES"},
                    {"3741", "MILLENNIUM HOTELS"},
                    {"3742", "CLUB MED"},
                    {"3743", "BILTMORE HOTEL & SUITES"},
                    {"3744", "CAREFREE RESORTS"},
                    {"3745", "ST. REGIS HOTEL"},
                    {"3746", "THE ELIOT HOTEL"},
                    {"3747", "CLUB CORP/CLUB RESORTS"},
                    {"3748", "WELLESLEY INNS"},
                    {"3749", "THE BEVERLY HILLS HOTEL"},
                    {"3750", "CROWNE PLAZA HOTELS"},
                    {"3751", "HOMEWOOD SUITES"},
                    {"3752", "PEABODY HOTELS"},
                    {"3753", "GREENBRIAR RESORTS"},
                    {"3754", "AMELIA ISLAND PLANTATION"},
                    {"3755", "THE HOMESTEAD"},
                    {"3756", "SOUTH SEAS RESORTS"},
                    {"3757", "CANYON RANCH"},
                    {"3758", "KAHALA MANDARIN ORIENTAL HOTEL"},
                    {"3759", "THE ORCHID AT MAUNA LANI"},
                    {"3760", "HALEKULANI HOTEL/WAIKIKI PARC"},
                    {"3761", "PRIMADONNA HOTEL AND CASIN0"},
                    {"3762", "WHISKEY PETE'S HOTEL AND CASIN0"},
                    {"3763", "CHATEAU ELAN WINERY AND RESORT"},
                    {"3764", "BEAU RIVAGE HOTEL AND CASIN0"},
                    {"3765", "BELLAGI0"},
                    {"3766", "FREMONT HOTEL AND CASIN0"},
                    {"3767", "MAIN STREET STATION HOTEL AND CASIN0"},
                    {"3768", "SILVER STAR HOTEL AND CASIN0"},
                    {"3769", "STRATOSPHERE HOTEL AND CASIN0"},
                    {"3770", "SPRINGHILL SUITES"},
                    {"3771", "CAESAR'S HOTEL AND CASIN0"},
                    {"3772", "NEMACOLIN WOODLANDS"},
                    {"3773", "THE VENETIAN RESORT HOTEL CASIN0"},
                    {"3774", "NEW YORK-NEW YORK HOTEL AND CASIN0"},
                    {"3775", "SAND'S RESORT"},
                    {"3776", "NEVELE GRANDE RESORT AND COUNTRY CLUB"},
                    {"3777", "MANDALAY BAY RESORT"},
                    {"3778", "FOUR POINTS HOTELS"},
                    {"3779", "W HOTELS"},
                    {"3780", "DISNEYLAND HOTELS"},
                    {"3781", "PATRICIA GRAND RESORT HOTELS"},
                    {"3782", "ROSEN HOTELS AND RESORTS"},
                    {"3783", "TOWN AND COUNTRY RESORT&CONVENTION CNTR."},
                    {"3784", "FIRST HOSPITALITY HOTELS"},
                    {"3785", "OUTRIGGER HOTELS AND RESORTS"},
                    {"3786", "OHANA HOTELS OF HAWAII"},
                    {"3787", "CARIBE ROYALE RESORTS"},
                    {"3788", "ALA MOANA HOTEL"},
                    {"3789", "SMUGGLERS NOTCH RESORT"},
                    {"3790", "RAFFLES HOTEL"},
                    {"3791", "STAYBRIDGE SUITES"},
                    {"3792", "CLARIDGE CASINO HOTELS"},
                    {"3793", "THE FLAMINGO HOTELS"},
                    {"3794", "GRAND CASINO HOTELS"},
                    {"3795", "PARIS LAS VEGAS HOTELS"},
                    {"3796", "PEPPERMILL HOTEL CASIN0"},
                    {"3797", "ATLANTIC CITY HILTON RESORTS"},
                    {"3798", "EMBASSY VACATION RESORT"},
                    {"3799", "HALE KOA HOTEL"},
                    {"4011", "FREIGHT RAILWAYS"},
                    {"4111", "LOCAL PASSENGER TRANS."},
                    {"4112", "PASSENGER RAILWAYS"},
                    {"4119", "AMBULANCE SERVICES"},
                    {"4121", "TAXICABS/LIMOUSINES"},
                    {"4131", "BUS LINES,INCLUDING CHARTER"},
                    {"4214", "MOTOR FREIGHT CARRIERS"},
                    {"4215", "COURIER SERVICES"},
                    {"4225", "PUBLIC WAREHOUSING"},
                    {"4411", "STEAMSHIP/CRUISE LINES"},
                    {"4457", "BOAT RENTALS & LEASES"},
                    {"4468", "MARINAS, MARINE SERVICE"},
                    {"4511", "AIR TRANSPORTATION"},
                    {"4582", "AIRPORTS,FLYING FIELDS,TERMINALS"},
                    {"4722", "TRAVEL AGENCIES"},
                    {"4761", "TRAVEL SERVICES MAIL"},
                    {"4784", "TOLL AND BRIDGE FEES"},
                    {"4789", "TRANSPORTATION SERVICES, NOT ELSEWHERE"},
                    {"4812", "TELEPHONE SERVICE/EQUIPMENT"},
                    {"4814", "TELEPHONE SERVICE/MAG STRIPE CALLS"},
                    {"4815", "VISAPHONE"},
                    {"4816", "COMPUTER NETWORK/INFORMATION SERVICES"},
                    {"4821", "TELEGRAPH SERVICES"},
                    {"4829", "MONEY TRANSFER-MERCHANT"},
                    {"4899", "CABLE TELEVISION SERVICES"},
                    {"4900", "UTILITIES-ELECTRIC,GAS,WATER"},
                    {"5013", "MOTOR VEHICLE SUPPPLIES & NEW PARTS"},
                    {"5021", "COMMERCIAL FURNITURE"},
                    {"5039", "CONSTRUCTION MATERIALS"},
                    {"5044", "OFFC,PHOTOGRPHIC,PHOTOCOPY,MICROFILM EQ"},
                    {"5045", "BUSINESS TO BUSINESS"},
                    {"5046", "COMMERCIAL EQPMNT NOT ELSEWH CLASSIFIED"},
                    {"5047", "LAB/MED/DENTAL/OPHTHALMIC HOSP EQ&SUPPL"},
                    {"5051", "METAL SERVICE CENTER"},
                    {"5065", "ELECTRICAL PARTS AND EQUIPMENT"},
                    {"5072", "HARDWARE EQUIPMNT AND SUPPLIES"},
                    {"5074", "PLUMBING AND HEATING EQUIPMNT"},
                    {"5085", "INDUSTRIAL SUPPLIES NOT ELSEWH CLSSIFIED"},
                    {"5094", "PRECIOUS STONES,METALS,WATCHES,JEWELRY"},
                    {"5099", "DURABLE GOODS NOT ELSEWHERE CLASSIFIED"},
                    {"5111", "STATIONERY,OFFC SUPPLIES,PRINTING,WR PPR"},
                    {"5122", "DRUGS,DRUG PROPRIETIES,DRUGGIST SUNDRIES"},
                    {"5131", "PIECE GOODS,NOTIONS,AND OTHER DRY GOODS"},
                    {"5137", "MENS,WOMENSCHILDREN'S UNIFORMS,COMM CLTH"},
                    {"5139", "MENS,WOMENSCHILDREN'S UNIFORMS,COMM CLTH"},
                    {"5169", "CHEMICALS&ALLIED PRODUCTS NOT ELSEWHERE"},
                    {"5172", "PETROLEUM&PETROLEUM PRODUCTS"},
                    {"5192", "BOOKS,PERIODICALS,&NEWSPAPERS"},
                    {"5193", "FLORIST SUPPLIES,NURSERY STK,FLOWERS"},
                    {"5198", "PAINT,VARNISHES,SUPPLIES"},
                    {"5199", "NONDURABLE GOODS NOT ELSEWHERE CLASSIFD"},
                    {"5200", "HOME SUPPLY WAREHOUSE STORES"},
                    {"5211", "LUMBER & BUILDING MATERIALS"},
                    {"5231", "GLASS, PAINT, & WALLPAPER STORES"},
                    {"5251", "HARDWARE STORES"},
                    {"5261", "LAWN & GARDEN SUPPLY STORES"},
                    {"5262", "NEW MAIL ORDER"},
                    {"5271", "MOBILE HOME DEALERS"},
                    {"5300", "WHOLESALE CLUB"},
                    {"5309", "DUTY FREE STORES"},
                    {"5310", "DISCOUNT STORES"},
                    {"5311", "DEPARTMENT STORES"},
                    {"5331", "VARIETY STORES"},
                    {"5399", "MISCELLANEOUS GENERAL MERCHANDISE"},
                    {"5411", "GROCERY STORES,SUPERMARKETS"},
                    {"5422", "FREEZER & LOCKER MEAT PROVISIONERS"},
                    {"5441", "CANDY,NUT,& CONFECTIONERY STORES"},
                    {"5451", "DAIRY PRODUCTS STORES"},
                    {"5462", "BAKERIES"},
                    {"5499", "MISCELLANEOUS FOOD STORES-SPECIALTY"},
                    {"5511", "AUTOMOBILE & TRUCK NEW/USED SVC PARTS"},
                    {"5521", "AUTOMOBILE & TRUCK DEALERS USED ONLY"},
                    {"5532", "AUTOMOTIVE TIRE STORES"},
                    {"5533", "AUTOMOTIVE PARTS,ACCESSORIES STORES"},
                    {"5541", "SERVICE STATIONS"},
                    {"5542", "AUTOMATED GASOLINE DISPENSERS"},
                    {"5551", "BOAT DEALERS"},
                    {"5561", "RECREATIONAL & UTILITY TRAILERS"},
                    {"5571", "MOTORCYCLE DEALERS"},
                    {"5592", "MOTOR HOMES DEALERS"},
                    {"5598", "SNOWMOBILE DEALERS"},
                    {"5599", "MISCELLANEOUS AUTOMOTIVE DEALERS-NOT ELS"},
                    {"5611", "MEN'S & BOYS'CLOTHING"},
                    {"5621", "WOMEN'S READY-TO-WEAR STORES"},
                    {"5631", "WOMEN'S ACCESSORY & SPECIALTY SHOPS"},
                    {"5641", "CHILDREN'S AND INFANTS' WEAR"},
                    {"5651", "FAMILY CLOTHING STORES"},
                    {"5655", "SPORTS APPAREL, RIDING APPAREL STORES"},
                    {"5661", "SHOE STORES"},
                    {"5681", "FURRIERS & FUR SHOPS"},
                    {"5691", "MEN'S WOMEN'S CLOTHING STORES"},
                    {"5697", "TAILORS,SEAMSTRESSES, MENDING"},
                    {"5698", "WIG AND TOUPEE STORES"},
                    {"5699", "MISCELLANEOUS APPAREL"},
                    {"5712", "FURNITURE,HOME FURNISHINGS"},
                    {"5713", "FLOOR COVERING STORES"},
                    {"5714", "DRAPERY,WINDOWCOVERING,UPHOLSTERY"},
                    {"5718", "FIREPLACE,FIREPLACE SCREENS"},
                    {"5719", "MISCELLANEOUS HOME FURNISHING"},
                    {"5722", "HOUSEHOLD APPLIANCE STORES"},
                    {"5732", "RADIO,TELEVISION, & STER0"},
                    {"5733", "MUSIC STORES, MUSICAL INSTRUMENTS"},
                    {"5734", "COMPUTER SOFTWARE STORES"},
                    {"5735", "RECORD SHOPS"},
                    {"5811", "CATERERS"},
                    {"5812", "EATING PLACES, REST. EXCEPT EXPRESS PAY"},
                    {"5813", "DRINKING PLACES"},
                    {"5814", "FAST FOOD RESTAURANTS"},
                    {"5912", "DRUG STORES & PHARMACIES"},
                    {"5921", "PACKAGE STORES"},
                    {"5931", "USED MERCHANDISE STORES"},
                    {"5932", "ANTIQUE SHOPS"},
                    {"5933", "PAWN SHOPS"},
                    {"5935", "WRECKING AND SALVAGE YARDS"},
                    {"5937", "ANTIQUE REPRODUCTIONS"},
                    {"5940", "BICYCLE SHOPS-SALES & SERVICE"},
                    {"5941", "SPORTING GOODS STORES"},
                    {"5942", "BOOK STORES"},
                    {"5943", "STATIONERY STORES"},
                    {"5944", "JEWELRY STORES"},
                    {"5945", "HOBBY TOY & GAME SHOPS"},
                    {"5946", "CAMERA & PHOTOGRAPHIC SUPPLY"},
                    {"5947", "GIFT, CARD, NOVELTY"},
                    {"5948", "LUGGAGE & LEATHER GOODS"},
                    {"5949", "SEWING NEEDLEWORK"},
                    {"5950", "GLASSWARE/CRYSTAL STORES"},
                    {"5960", "DIRECT MARKETING INSURANCE SRVS"},
                    {"5961", "MAIL ORDER CATALOG"},
                    {"5962", "HIGH RISK MCC'S."},
                    {"5963", "DIRECT SELLING ESTABLISHMENTS"},
                    {"5964", "CATALOG MERCHANT"},
                    {"5965", "COMB CATALOG AND RETAIL MERCH."},
                    {"5966", "HIGH RISK MCC'S."},
                    {"5967", "HIGH RISK MCC'S."},
                    {"5968", "CONTINUITY/SUBSCRIPTION MERCH."},
                    {"5969", "DIRECT MARKETERS-NOT ELSEWHERE CLASS."},
                    {"5970", "ARTISTS SUPPLY & CRAFT SHOPS"},
                    {"5971", "ART DEALERS & GALLERIES"},
                    {"5972", "STAMP & COIN STORES"},
                    {"5973", "RELIGIOUS GOODS STORES"},
                    {"5974", "RUBBER STAMP STORES"},
                    {"5975", "HEARING AIDS, SALES, SERVICE"},
                    {"5976", "ORTHOPEDIC GOODS"},
                    {"5977", "COSMETIC STORES"},
                    {"5978", "TYPEWRITERS"},
                    {"5983", "FUEL OIL DEALERS,WOOD,COAL,LPG"},
                    {"5992", "FLORISTS"},
                    {"5993", "CIGAR STORES AND STANDS"},
                    {"5994", "NEWS DEALERS & NEWSSTANDS"},
                    {"5995", "PET SHOPS, PET FOODS"},
                    {"5996", "SWIMMING POOLS, SALES & SERVICE"},
                    {"5997", "ELECTRIC RAZOR STORES"},
                    {"5998", "TENT AND AWNING SHOPS"},
                    {"5999", "MISCELLANEOUS AND SPECIALTY RETAIL"},
                    {"6010", "MEMBER FNCL.INST.MANUAL CASH DSBRSMNT."},
                    {"6011", "MEMBER FNCL.INST.AUTOMATED CASH DSBRSMNT"},
                    {"6012", "MEMBER FINCL.INST.MERCHANDISE & SERVICES"},
                    {"6015", "NON FIN INST STAMPS"},
                    {"6050", "QUASI CASH-MEMBER FINCL/INSTITUTION"},
                    {"6051", "QUASI CASH-MERCHANT"},
                    {"6211", "SECURITY BROKERS/DEALERS"},
                    {"6300", "INSURANCE SALES AND UNDERWRITING"},
                    {"6513", "RE AGENTS, BROKERS, MGRS"},
                    {"6529", "REMOTE STORED VAL BK"},
                    {"6530", "REMOTE STORED VAL MERC"},
                    {"6531", "PYMT.SVC.PROVIDR.MONEY TRNSF.FOR PURCHAS"},
                    {"6534", "MONEY TRANSFER-MEMBER FINCL/INSTITUTION"},
                    {"6535", "VALUE PURCHASE-MEMBER FINANCIAL INSTITUT"},
                    {"7011", "CENTRAL RESERVATION SERVICES"},
                    {"7012", "TIMESHARES"},
                    {"7032", "SPORTING & RECREATIONAL CAMPS"},
                    {"7033", "TRAILER PARKS & CAMP SITES"},
                    {"7210", "LAUNDRY, CLEANING, & GARMENT SERVICES"},
                    {"7211", "LAUNDRIES-FAMILY & COMMERCIAL"},
                    {"7216", "DRY CLEANERS"},
                    {"7217", "CARPET AND UPHOLSTERY CLEANING"},
                    {"7221", "PHOTOGRAPHIC STUDIOS-PORTRAITS"},
                    {"7230", "BEAUTY SHOPS, BARBER SHOPS"},
                    {"7251", "SHOE REPAIR SHOPS,SHOE SHINE PARLORS"},
                    {"7261", "FUNERAL SERVICE & CREMATORIES"},
                    {"7273", "DATING AND ESCORT SERVICES"},
                    {"7276", "TAX PREPARATION SERVICE"},
                    {"7277", "COUNSELING SERVICE"},
                    {"7278", "BUYING/SHOPPING SERVICES, CLUBS"},
                    {"7280", "HOSPITAL PATIENT PERSONAL FUNDS"},
                    {"7295", "BABYSITTING SERVICES"},
                    {"7296", "CLOTHING-RENTAL, COSTUMES"},
                    {"7297", "MASSAGE PARLORS"},
                    {"7298", "HEALTH & BEAUTH SPAS"},
                    {"7299", "MISCELLANEOUS PERSONAL SERVICES"},
                    {"7311", "ADVERTISING SERVICES"},
                    {"7321", "CONSUMER CREDIT REPORTING AGENCIES"},
                    {"7333", "COMMERCIAL PHOTOGRAPHY"},
                    {"7338", "QUICK COPY AND REPRODUCTION SERVICES"},
                    {"7339", "STENOGRAPHIC SERVICES"},
                    {"7342", "DISINFECTING & EXTERMINATING SERVICES"},
                    {"7349", "CLEANING & MAINTENANCE"},
                    {"7361", "EMPLOYEMENT AGENCIES"},
                    {"7372", "COMPUTER AND DATA PROCESSING SERVICES"},
                    {"7375", "INFORMATION RETRIEVAL SRVS"},
                    {"7379", "COMPUTER MAINT,REPAIR,SRVS NOT CLASSFIED"},
                    {"7392", "MANAGEMENT, CONSULTING"},
                    {"7393", "DECTECTIVE AGENCIES"},
                    {"7394", "EQUIPMENT RENTAL & LEASING SERVICES"},
                    {"7395", "PHOTOFINISHING LABORATORIES"},
                    {"7399", "BUSINESS SERVICES, NOT ELSEWHERE"},
                    {"7511", "TRUCK STOP"},
                    {"7512", "AUTO RENTALS & LEASING"},
                    {"7513", "TRUCK AND UTILITY TRAILER RENTALS"},
                    {"7519", "MOTOR HOME & REC VEHICLES RENTAL"},
                    {"7523", "PARKING LOTS & GARAGES"},
                    {"7531", "AUTOMOTIVE TOP AND BODY REPAIR"},
                    {"7534", "TIRE RETREADING & REPAIR"},
                    {"7535", "PAINT SHOPS-AUTOMOTIVE"},
                    {"7538", "AUTOMOTIVE REPAIR SHOPS-NON-DEALER"},
                    {"7542", "CAR WASHES"},
                    {"7549", "TOWING SERVICES"},
                    {"7622", "RADIO,TELEVISION & STERO REPAIR"},
                    {"7623", "AIR CONDITIONING & REFRIGERATION REPAIR"},
                    {"7629", "ELECTRICAL & SMALL APPLIANCE REPAIR"},
                    {"7631", "WATCH, CLOCK & JEWELRY REPAIR"},
                    {"7641", "REUPHOLSTERY & FURNITURE REPAIR"},
                    {"7692", "WELDING"},
                    {"7699", "MISCELLANEOUS REPAIR SHOPS"},
                    {"7829", "MOTION PICTURE & VIDEO TAPE PROD&DISTRIB"},
                    {"7832", "MOTION PICTURE THE. EXCEPT EXP PAY"},
                    {"7833", "ESP MERCHANTS"},
                    {"7841", "VIDEO TAPE RENTAL STORES"},
                    {"7911", "DANCE HALLS,STUDIOS/SCHOOLS"},
                    {"7922", "THEATRICAL PRODUCERS"},
                    {"7929", "BANDS, ORCHESTRAS,"},
                    {"7932", "BILLARD AND POOL ESTABLISHMENTS"},
                    {"7933", "BOWLING ALLEYS"},
                    {"7941", "COMMERCIAL SPORTS,"},
                    {"7991", "TOURIST ATTRACTIONS & EXHIBITS"},
                    {"7992", "GOLF COURSES-PUBLIC"},
                    {"7993", "VIDEO AMUSEMENT GAME SUPPLIES"},
                    {"7994", "VIDEO GAME ARCADES"},
                    {"7995", "GAMBLING TRANSACTIONS"},
                    {"7996", "AMUSEMENT PARKS"},
                    {"7997", "MEMBERSHIP CLUBS"},
                    {"7998", "AQUARIUMS, SEAQUARIUMS"},
                    {"7999", "RECREATION SERVICES"},
                    {"8011", "DOCTORS, PHYSICIANS"},
                    {"8021", "DENTISTS, ORTHODONTISTS"},
                    {"8031", "OSTEOPATHS"},
                    {"8041", "CHIROPRACTORS"},
                    {"8042", "OPTOMETRISTS, OPHTHALMOLOGISTS"},
                    {"8043", "OPTICIANS"},
                    {"8049", "CHIROPODISTS, PODIATRISTS"},
                    {"8050", "CONVALESCENT HOMES/NURSING"},
                    {"8062", "HOSPITALS"},
                    {"8071", "MEDICAL DENTAL LABORATORIES"},
                    {"8099", "MEDICAL SERVICES & HEALTH PRACTITIONERS"},
                    {"8111", "LEGAL SERVICES, ATTORNEYS"},
                    {"8211", "ELEMENTARY & SECONDARY SCHOOLS"},
                    {"8220", "COLLEGES, UNIVERSITIES,"},
                    {"8241", "CORRESPONDENCE SCHOOLS"},
                    {"8244", "BUSINESS & SECRETARIAL SCHOOLS"},
                    {"8249", "VOCATIONAL & TRADE SCHOOLS"},
                    {"8299", "SCHOOLS & EDUCATIONAL SVCS,NOT ELSW."},
                    {"8351", "CHILD DAY CARE SERVICES"},
                    {"8398", "CHARITABLE & SOCIAL SERVICE ORGANIZATION"},
                    {"8641", "CIVIC, SOCIAL, & FRATERNAL ASSOC."},
                    {"8651", "POLITICAL ORGANIZATIONS"},
                    {"8661", "RELIGIOUS ORGANIZATIONS"},
                    {"8675", "AUTOMOBILE ASSOCIATIONS"},
                    {"8699", "MEMBERSHIP ORGANIZATIONS,NOT ELSEWHERE"},
                    {"8734", "TESTING LAB (NON-MEDICAL)"},
                    {"8911", "ARCHITECTURAL, ENGINEERING"},
                    {"8931", "ACCOUNTANTS, AUDITORS"},
                    {"8999", "PROFESSIONAL SEVICES, NOT ELSEWHERE"},
                    {"9063", "VERS III"},
                    {"9211", "COURT COSTS/ALIMONY,CHILD SUPP."},
                    {"9222", "FINES"},
                    {"9223", "BAIL AND BOND PAYMENTS"},
                    {"9311", "TAX PAYMENTS"},
                    {"9399", "GOVERNMENT SERVICES, NOT ELSEWHERE"},
                    {"9401", "FOOD STAMPS"},
                    {"9402", "POSTAGE STAMPS"},
                    {"9411", "GOVERNMENT LOAN PAYMENTS"},
                    {"9700", "AUTOMATED REFERRAL SERVICE"},
                    {"9751", "U.K. SUPERMARKETS,ELEC HOT FILE"},
                    {"9752", "U.K. PETROL STATIONS,ELEC HOT FILE"}
                }
                ' Collects each character of every amount string as a one-character string. It is
                ' never cleared, so the symbol test below also sees characters from all earlier
                ' rows, not only the current one.
                Dim Currencies As New List(Of String)
                ' Maps a culture's currency symbol to the ISO currency code of that culture's
                ' region, keeping the first culture found for each symbol.
                Dim regionCurrency As New Dictionary(Of String, String)
                ' Cultures are visited in the order GetCultures returns them, and the ContainsKey
                ' test keeps the first one per symbol. A symbol shared by several regions, such as
                ' "$", therefore maps to whichever region comes first. Neutral cultures and the
                ' invariant culture (empty name) are skipped because RegionInfo needs a specific
                ' culture.
                For Each Culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.AllCultures)
                    If Not Culture.IsNeutralCulture AndAlso Not String.IsNullOrEmpty(Culture.Name) Then
                        Dim nfi As NumberFormatInfo = Culture.NumberFormat
                        If Not regionCurrency.ContainsKey(nfi.CurrencySymbol) Then
                            'Use a temporary RegionInfo to pull the ISO currency symbol
                            regionCurrency.Add(nfi.CurrencySymbol, (New RegionInfo(Culture.Name)).ISOCurrencySymbol)
                        End If
                    End If
                Next
                Dim fileExt As String = dialog.FileName()
                ' fileExt holds the full chosen path. The suffix test ignores case.
                If fileExt.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) OrElse fileExt.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase) Then
                    ' Nothing here means no usable provider. The tables were already cleared, so
                    ' the caller is left with empty tables after the Return below.
                    Dim excelConnection As OleDbConnection = (getConnection(fileExt))
                    Dim workingTable As DataTable = New DataTable()
                    If IsNothing(excelConnection) Then
                        ' The last two arguments attach a help button to the message box; clicking
                        ' it opens the given help path under the given keyword.
                        MessageBox.Show("Cannot load Excel file without either:" & ControlChars.CrLf & "1. Excel being installed." _
                            & ControlChars.CrLf & "OR:" & ControlChars.CrLf & "2. Access DB Engine driver installed." _
                            & ControlChars.CrLf & ControlChars.CrLf & "Click on the help button below to download and install the Microsoft Access Database Engine Redistributable." _
                            , "Excel Error", MessageBoxButtons.OK,
                                                              MessageBoxIcon.Error,
                                                              MessageBoxDefaultButton.Button1,
                                                              0,
                                                              "https://www.microsoft.com/en-gb/download/details.aspx?id=13255",
                                                              "Access DB Engine Redistributables")
                        Return Nothing
                    Else
                        Try
                            excelConnection.Open()
                            ' Restricts the schema query to objects of type TABLE, which for Excel
                            ' include the sheets. The first listed name is used, whichever one the
                            ' provider puts first; a workbook that yields none throws at Rows(0),
                            ' and the Catch below reports it.
                            Dim tables As DataTable = excelConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                            Dim sheet As String = CStr(tables.Rows(0)("TABLE_NAME"))
                            ' The name is wrapped in brackets because Excel sheet names end in "$"
                            ' and may contain spaces.
                            Using da As OleDbDataAdapter = New OleDbDataAdapter("SELECT * FROM [" _
                                            + (sheet + "]"), excelConnection)

                                ' The whole sheet is copied into workingTable, so all later
                                ' parsing works on memory only.
                                da.Fill(workingTable)
                            End Using
                            ' The connection is closed before parsing, since nothing after this
                            ' point reads from the workbook.
                            excelConnection.Close()
                        Catch ex As Exception
                            ' Disposing also closes the connection if the failure came after Open.
                            excelConnection.Dispose()
                            MessageBox.Show(("Error connecting to Excel file." + (ControlChars.CrLf + ex.Message)), "Excel Error.",
                                            MessageBoxButtons.OK, MessageBoxIcon.Error)
                            ' Returns with the tables already cleared and the partial workingTable
                            ' discarded.
                            Return Nothing

                        End Try

                    End If

                    ' Holds the row being parsed: either the original sheet row or a row of wTable
                    ' built by splitting a single text cell.
                    Dim wRow As DataRow = Nothing
                    Dim wTable As DataTable = New DataTable

                    ' Ten untyped columns, matching the ten fields of the statement layout and the
                    ' count the text branch requires. An ItemArray with more than ten fields
                    ' throws and is counted in ErrorDict; fewer fields leave the remaining cells
                    ' at their default.
                    wTable.Columns.AddRange({New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn, New DataColumn})
                    ' Each sheet row is handled on its own. The outer Try with its empty Catch
                    ' drops any exception that the inner handlers do not catch, without counting
                    ' it.
                    For Each x As DataRow In workingTable.Rows
                        Try
                            progressBox.Text = String.Format("Loading WeldaLor file .... line: {0}", workingTable.Rows.IndexOf(wRow))
                            ' A sheet with fewer than two columns means each whole line sits in
                            ' one cell. That cell is then parsed again as comma-separated text
                            ' with quoted fields.
                            If x.ItemArray.Count < 2 Then
                                Try
                                    ' The cell text is turned into UTF-8 bytes and read back by a
                                    ' parser over a memory stream; the single ReadFields call
                                    ' reads only the first record of the cell. CStr on a DBNull
                                    ' cell throws, and the Catch below counts it.
                                    Using csvReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(CStr(x(0)))), Encoding.UTF8) With {.Delimiters = New String() {","}, .HasFieldsEnclosedInQuotes = True}
                                        ' NewRow does not add the row to wTable; wTable only
                                        ' supplies the ten-column schema.
                                        wRow = wTable.NewRow
                                        wRow.ItemArray = csvReader.ReadFields()
                                    End Using
                                Catch ex As Exception
                                    If ErrorDict.ContainsKey(ex.Message) Then
                                        ErrorDict(ex.Message) += 1
                                    Else
                                        ErrorDict.Add(ex.Message, 1)
                                    End If
                                    ' A line that cannot be split is skipped entirely and produces
                                    ' no transaction.
                                    Continue For
                                End Try
                            Else
                                ' With two or more columns the sheet row is used as it is. Its
                                ' cells are read by position 0 to 9, so a row with fewer than ten
                                ' cells throws at the first absent index and is counted as an
                                ' error.
                                wRow = x
                            End If

                            ' Header, title and blank rows drop out here because their first
                            ' cell is not a date, and none of them is counted. IsDate uses the
                            ' current culture. The exact "d/M/yyyy" fallback always takes "/" as
                            ' the separator.
                            If IsDate(wRow(0)) OrElse
                                Date.TryParseExact(CStr(wRow(0)), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, tDate) Then
                                ' OrElse stops after IsDate when it succeeds, so TryParseExact
                                ' never sets tDate in that case and this line supplies it. When
                                ' IsDate fails, tDate already holds the exact parse.
                                If IsDate(wRow(0)) Then tDate = CDate(wRow(0))


                                Try
                                    ' Parsed with en-GB rules and NumberStyles.Any, so "£1,234.50"
                                    ' gives 1234.50 and "(12.00)" gives -12.00. The sign stays as
                                    ' written, because this branch never applies the debit flag to
                                    ' the amount. A failure here skips the row before any counter
                                    ' changes.
                                    trnAmount = Decimal.Parse(CStr(wRow(2)), NumberStyles.Any, CultureInfo.GetCultureInfo("en-GB"))
                                    row = dt.NewRow()
                                    ' The characters are added before the later steps run, so a
                                    ' row that fails further down still leaves its characters in
                                    ' Currencies.
                                    Array.ForEach(CStr(wRow(2)).Trim().ToArray(), Sub(ch) Currencies.Add(ch))
                                    ' The counter is bumped before the row is filled. If a later
                                    ' step throws, that number is used up and the next row of the
                                    ' same date gets the one after it.
                                    If dtFITID.ContainsKey(tDate) Then
                                        dtFITID(tDate) += 1
                                    Else
                                        dtFITID.Add(tDate, 1)
                                    End If

                                    row("Date") = tDate
                                    ' For example, the third row dated on a given day produces
                                    ' "FITID" + that day as yyyyMMdd + "003". The D3 format pads
                                    ' to three digits but never cuts, so a 1000th row on one date
                                    ' gets a four-digit suffix.
                                    row("FITID") = "FITID" & Format(tDate, "yyyyMMdd") & dtFITID(tDate).ToString("D3")
                                    ' Column 8 is the debit/credit flag. "d" or "D" gives DEBIT,
                                    ' "c" or "C" gives CREDIT, and any other text, including a
                                    ' whole word such as "Debit", gives OTHER. CStr of a DBNull
                                    ' cell throws, and the row is counted as an error.
                                    row("TRNTYPE") = If({"D", "C"}.Contains(CStr(wRow(8)).Trim().ToUpper),
                                                        If(CStr(wRow(8)).Trim().ToUpper.Equals("D"), "DEBIT", "CREDIT"), "OTHER")
                                    ' Intersect yields distinct values, so the count is of
                                    ' distinct symbols. If "£" is the only key among the collected
                                    ' characters, the row gets that symbol's ISO code; with no
                                    ' match, or with two different symbols seen across rows, it
                                    ' gets cur. Symbols longer than one character can never match,
                                    ' because only single characters are collected.
                                    row("Currency") = If((Currencies.Intersect(regionCurrency.Keys).Count = 1),
                                               regionCurrency(Currencies.Intersect(regionCurrency.Keys).First()),
                                               cur)
                                    ' Memo is the description looked up from the code in column 9,
                                    ' or Nothing when the code is not in tDescDict.
                                    row("Memo") = If(tDescDict.ContainsKey(CStr(wRow(9)).Trim()), tDescDict(CStr(wRow(9)).Trim()), Nothing)
                                    ' Payee keeps the raw trimmed merchant text; only the copy
                                    ' passed to addPayee has its inner whitespace collapsed.
                                    row("Payee") = CStr(wRow(3)).Trim()
                                    row("Reference") = CStr(wRow(7)).Trim()
                                    row("Amount") = trnAmount
                                    ' The row is added only after every field is set, so a row
                                    ' that throws part way stays detached and never reaches the
                                    ' table.
                                    dt.Rows.Add(row)
                                    ' Columns 3 to 6 sit in the same positions as the text
                                    ' layout's Merchant, Merchant City, Merchant County and
                                    ' Merchant Postal Code. Runs of whitespace, line breaks
                                    ' included, become one space, so the regex cut in addPayee is
                                    ' not stopped by a newline. Unlike the text branch, this
                                    ' branch adds payees for credits as well as debits.
                                    If Not String.IsNullOrEmpty(CStr(wRow(3)).Trim()) Then addPayee(Regex.Replace(CStr(wRow(3)), "\s+", " "),
                                                                                               Regex.Replace(CStr(wRow(4)), "\s+", " "),
                                                                                               Regex.Replace(CStr(wRow(5)), "\s+", " "),
                                                                                               Regex.Replace(CStr(wRow(6)), "\s+", " "))

                                Catch ex As Exception
                                    ' Any parse or cast failure in this row lands here; the row is
                                    ' skipped and its message counted.
                                    If ErrorDict.ContainsKey(ex.Message) Then
                                        ErrorDict(ex.Message) += 1
                                    Else
                                        ErrorDict.Add(ex.Message, 1)
                                    End If
                                End Try
                            End If
                        Catch ex As Exception

                        End Try
                    Next

                Else
                    ' Fields of the first line, compared with targetColumns to choose how
                    ' Currency, Memo and Payee are filled.
                    Dim columnHeaders As String() = Nothing
                    ' Only separates the header line from the rest: it goes from 0 to 1 once and
                    ' counts nothing after that.
                    Dim lineCount As Integer = 0
                    ' The ten header names of the expected layout, in field order. Fields are
                    ' still read by position 0 to 9, whatever the header says.
                    Dim targetColumns As String() = {
                        "Transaction Date",
                        "Posting Date",
                        "Billing Amount",
                        "Merchant",
                        "Merchant City",
                        "Merchant County",
                        "Merchant Postal Code",
                        "Reference Number",
                        "Debit/Credit Flag",
                        "SICMCC Code"
                    }

                    ' This Try covers opening and reading the file. A failure here stops the load,
                    ' but rows already added stay in dt and are still summarised below.
                    Try
                        ' True turns on byte-order-mark detection, so files with a mark are
                        ' decoded by that mark; a file without one is read as UTF-8.
                        Using sR As New StreamReader(fileExt, True)
                            ' Each physical line is read and parsed on its own, so a quoted field
                            ' that spans a line break cannot be joined, and that line fails in
                            ' ReadFields.
                            Do While Not sR.EndOfStream

                                ' Null characters are removed before parsing; the UTF-8 encode and
                                ' decode round trip returns the same text for ordinary input.
                                Using csvReader As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(System.Text.Encoding.UTF8.GetString(System.Text.Encoding.UTF8.GetBytes(sR.ReadLine().Replace(vbNullChar, String.Empty)))))

                                    csvReader.HasFieldsEnclosedInQuotes = True
                                    ' The comma is used only when the path ends in lowercase
                                    ' ".csv", because this EndsWith is case-sensitive. Paths
                                    ' ending ".CSV", ".txt" or ".tsv" are split on tabs.
                                    csvReader.Delimiters = New String() {If(fileExt.EndsWith(".csv"), ",", vbTab)}
                                    'Skip Header Row
                                    Try

                                        ' The first line is always taken as the header, whatever
                                        ' its content, and never produces a row.
                                        If lineCount = 0 Then
                                            columnHeaders = csvReader.ReadFields()
                                            lineCount += 1
                                            Continue Do
                                        End If

                                        ' On a blank line ReadFields returns Nothing, which is
                                        ' handled just below.
                                        csvData = csvReader.ReadFields()

                                        progressBox.Text = String.Format("Loading WeldaLor file .... line: {0}", csvReader.LineNumber)
                                        ' Blank lines and lines without exactly ten fields are
                                        ' skipped silently and are not counted in ErrorDict.
                                        If IsNothing(csvData) Then
                                            Continue Do
                                        ElseIf csvData.Count <> 10 Then
                                            Continue Do

                                        ElseIf DateTime.TryParseExact(csvData(0).Trim(),
                                                                                         New String() {"d/M/yyyy", "dd/M/yyyy", "yyyy-M-d", "yyyy-M-dd"},
                                                                                         CultureInfo.InvariantCulture,
                                                                                         DateTimeStyles.AssumeLocal,
                                                                                         tDate) Then

                                            ' Dates are accepted day-first with slashes or
                                            ' year-first with dashes, whatever the current
                                            ' culture's date separator.
                                            row = dt.NewRow()
                                            ' Drops the first character, or the first two when the
                                            ' text starts with "-", so "£12.50" and "-£12.50" both
                                            ' give 12.50. Math.Abs then discards any remaining
                                            ' sign, and the debit flag restores the sign below.
                                            trnAmount = Math.Abs(Decimal.Parse(csvData(2).
                                                        Trim().
                                                        Substring(If(csvData(2).
                                                        Trim().
                                                        StartsWith("-"), 2, 1)),
                                                    NumberStyles.Any,
                                                    CultureInfo.GetCultureInfo("en-GB")))

                                            ' The counter is bumped before the later assignments,
                                            ' so a row that fails after this point still uses up
                                            ' its number.
                                            If dtFITID.ContainsKey(tDate) Then
                                                dtFITID(tDate) += 1
                                            Else
                                                dtFITID.Add(tDate, 1)
                                            End If
                                            ' Same FITID layout as the Excel branch: "FITID", the
                                            ' date as yyyyMMdd, then a sequence number of at least
                                            ' three digits.
                                            row("FITID") = String.Format("FITID{0}{1}", Format(tDate, "yyyyMMdd"), dtFITID(tDate).ToString("D3"))
                                            ' Date must be set before the valueDate check, because
                                            ' that check reuses tDate and overwrites it with the
                                            ' posting date.
                                            row("Date") = tDate

                                            ' The posting date in field 1 goes to valueDate only
                                            ' when the caller's table has that column. If the date
                                            ' does not parse, the cell stays unset and the row is
                                            ' still added.
                                            If dt.Columns.Contains("valueDate") AndAlso DateTime.TryParseExact(
                                                                                csvData(1).Trim(),
                                                                                New String() {"d/M/yyyy", "dd/M/yyyy", "yyyy-M-d", "yyyy-M-dd"},
                                                                                CultureInfo.InvariantCulture,
                                                                                DateTimeStyles.AssumeLocal,
                                                                                tDate) Then
                                                row("valueDate") = tDate
                                            End If

                                            ' Accepts "Debit" or "Credit" exactly as written, or a
                                            ' single "D" or "C" in any case; any other text gives
                                            ' OTHER. For example, "debit" upper-cases to "DEBIT",
                                            ' which is in neither list, so that row is OTHER.
                                            row("TRNTYPE") = If({"Debit", "Credit"}.Contains(csvData(8).Trim()), csvData(8).Trim().ToUpper(),
                                                                 If({"D", "C"}.Contains(csvData(8).Trim().ToUpper),
                                                                    If(csvData(8).Trim().ToUpper.Equals("D"), "DEBIT", "CREDIT"), "OTHER"))


                                            ' DEBIT rows become negative, and every other type
                                            ' stays positive: 12.50 with flag "D" gives -12.50,
                                            ' while with "C" or an unknown flag it stays 12.50.
                                            row("Amount") = trnAmount * If(CStr(row("TRNTYPE")).Equals("DEBIT"), -1, 1)

                                            ' Having all ten expected headers picks the first
                                            ' layout. The match is exact and case-sensitive on the
                                            ' untrimmed header text, and any other header set
                                            ' takes Case Else. If the first line was blank,
                                            ' columnHeaders is Nothing, so every row throws here
                                            ' and is counted.
                                            Select Case columnHeaders.Intersect(targetColumns).Count
                                                Case targetColumns.Count
                                                    ' With the full header set the currency is always
                                                    ' cur, which is GBP here, and the amount characters
                                                    ' are not collected.
                                                    row("Currency") = cur
                                                    ' Memo joins the merchant and the description, then
                                                    ' trims spaces and then hyphens; String.Format
                                                    ' writes Nothing as empty text. Merchant "SHOP" with
                                                    ' code "5411" gives "SHOP - GROCERY
                                                    ' STORES,SUPERMARKETS". With an unknown code, "SHOP
                                                    ' - " becomes "SHOP -" and then "SHOP ", keeping the
                                                    ' space before the removed hyphen.
                                                    row("Memo") = String.Format("{0} - {1}",
                                                                                                csvData(3).Trim(),
                                                                                                If(tDescDict.ContainsKey(csvData(9).Trim()), tDescDict(csvData(9).Trim()), Nothing)
                                                                                                ).Trim().Trim("-"c)
                                                    ' In this layout Payee is filled only for debits, so
                                                    ' credit rows leave Payee unset.
                                                    If CDec(row("Amount")) < 0 Then
                                                        row("Payee") = csvData(3).Trim()
                                                    End If
                                                    ' Only debits with a merchant name feed the payee
                                                    ' table. The values are trimmed, but their inner
                                                    ' whitespace is kept.
                                                    If CDec(row("Amount")) < 0 AndAlso Not String.IsNullOrEmpty(csvData(3).Trim()) Then
                                                        addPayee(csvData(3).Trim(), csvData(4).Trim(), csvData(5).Trim(), csvData(6).Trim())
                                                    End If

                                                Case Else
                                                    ' In this layout the amount characters feed the
                                                    ' shared currency test, as in the Excel branch.
                                                    Array.ForEach(csvData(2).Trim().ToArray(), Sub(ch) Currencies.Add(ch))

                                                    ' Same single-symbol rule as the Excel branch,
                                                    ' falling back to cur when the collected characters
                                                    ' contain no symbol key or more than one.
                                                    row("Currency") = If((Currencies.Intersect(regionCurrency.Keys).Count = 1),
                                                                                           regionCurrency(Currencies.Intersect(regionCurrency.Keys).First()),
                                                                              cur)

                                                    row("Memo") = If(tDescDict.ContainsKey(csvData(9).Trim()), tDescDict(csvData(9).Trim()), Nothing)
                                                    ' Here Payee is set for credits too, although only
                                                    ' debits reach addPayee.
                                                    row("Payee") = csvData(3).Trim()
                                                    If CDec(row("Amount")) < 0 AndAlso Not String.IsNullOrEmpty(csvData(3).Trim()) Then
                                                        ' Whitespace runs collapse to one space before
                                                        ' addPayee trims and cuts the values.
                                                        addPayee(Regex.Replace(csvData(3), "\s+", " "),
                                                            Regex.Replace(csvData(4), "\s+", " "),
                                                            Regex.Replace(csvData(5), "\s+", " "),
                                                            Regex.Replace(csvData(6), "\s+", " "))
                                                    End If
                                            End Select

                                            ' Set after the Select Case so that both layouts store
                                            ' field 7 as the reference.
                                            row("Reference") = csvData(7).Trim()
                                            ' Reaching this line means every assignment succeeded;
                                            ' a failure above leaves the row out of dt.
                                            dt.Rows.Add(row)

                                        End If
                                    Catch ex As Exception

                                        ' A row-level failure is counted, and parsing moves on to
                                        ' the next line.
                                        If ErrorDict.ContainsKey(ex.Message) Then
                                            ErrorDict(ex.Message) += 1
                                        Else
                                            ErrorDict.Add(ex.Message, 1)
                                        End If

                                    End Try


                                End Using
                                Continue Do
                            Loop

                        End Using
                    Catch ex As Exception
                        ' Shown when the file cannot be opened or read. Loading stops at that
                        ' line, and the code below still runs on whatever rows were added.
                        Dim ErrMsg As String = String.Format("The following error occured while trying to load the file. {0}{1}{2}", ControlChars.CrLf, ControlChars.CrLf, ex.Message)
                        MessageBox.Show(ErrMsg, String.Format("Error Loading file: {0}", fileExt), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try


                End If

                ' Releases the lookup table; nothing after this point reads it.
                tDescDict = Nothing
            Else
                Return Nothing
            End If
        End Using

        ' Runs after either branch. With no rows, the error goes only to the progress label, and
        ' the ErrorDict summary is not shown.
        If dt.Rows.Count = 0 Then
            progressBox.Text = "ERROR: File does not contain any transactions."
            Return Nothing
        End If

        ' Each distinct message appears once with its count in brackets; a message raised by three
        ' rows ends in " (3)".
        If ErrorDict.Count > 0 Then
            Dim errText As New StringBuilder()
            Array.ForEach(ErrorDict.Keys.ToArray(), Sub(x) errText.Append(x & " (" & CStr(ErrorDict(x)) & ")" & ControlChars.CrLf))
            MessageBox.Show(errText.ToString(), "Errors loading file.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            errText.Length = 0
        End If

        ' Picks the currency of the first row, in table order, whose Rate is exactly 1 and whose
        ' Currency is set. When one is found, it replaces Currency on every row, so the file is
        ' treated as single-currency. Rate is not written by this method, so the outcome depends
        ' on values the table itself supplies.
        Dim mEstimate As String = (From x In dt.Rows
                                   Where Not IsDBNull(x("Rate")) AndAlso Not IsDBNull(x("Currency")) AndAlso CDec(x("Rate")).Equals(1D)
                                   Select CStr(x("Currency"))).FirstOrDefault()

        If Not IsNothing(mEstimate) Then
            cur = mEstimate
            For Each x As System.Data.DataRow In dt.Rows
                ' Every row takes the estimated currency, including rows that had no currency
                ' before.
                x("Currency") = mEstimate
            Next
        End If

        Dim z As DataRow = Nothing
        ' Distinct non-null Account values. Account is not written by this method, so when none is
        ' set, no account rows are created.
        Dim accounts As String() = dt.Rows.
                    Cast(Of DataRow).
                    Where(Function(x) Not IsDBNull(x("Account"))).
                    Select(Function(x) CStr(x("Account"))).
                    Distinct.ToArray()

        ' Reused for each account and currency pair; it is reassigned before each use.
        Dim Amount As Decimal = 0
        For Each Acct As String In accounts
            ' The distinct currencies used by this account's rows; each one gets its own account
            ' row.
            Dim AC_Cur As String() = (From x In dt.Rows
                                      Where CStr(x("Account")).Equals(Acct)
                                      Select CStr(x("Currency"))).Distinct.ToArray()
            For Each C As String In AC_Cur
                z = acDt.NewRow()
                ' Sums the signed amounts, so debits lower the total: -12.50 and 100.00 give
                ' 87.50.
                Amount = (From x In dt.Rows Where CStr(x("Account")) = Acct AndAlso CStr(x("Currency")).Equals(C) Select CDec(x("Amount"))).Sum()
                ' The six values fill acDt's first six columns in this order: the account twice,
                ' the type "Credit Card", the currency, the total as text, and 1. N2 uses the
                ' current culture, so 1234.5 is written as "1,234.50" under en-GB.
                z.ItemArray = {Acct, Acct, "Credit Card", C, Amount.ToString("N2"), 1}
                acDt.Rows.Add(z)
            Next
        Next

        ' Only the DefaultView is sorted, and dt.Rows keeps insertion order. Within one date,
        ' FITID order follows the sequence numbers, which were given in file order.
        dt.DefaultView.Sort = "Date, FITID ASC"

        ' Distinct non-null currencies across all rows; more than one sets multiCurrency in the
        ' result.
        Dim DtValues As IEnumerable(Of String) = dt.Rows.
        Cast(Of DataRow).
        Where(Function(x) Not IsDBNull(x("Currency"))).
        Select(Function(x) CStr(x("Currency"))).
        ToList().Distinct()
        ' Reads column position 1 rather than the "Date" name, then sorts to get the first and
        ' last dates. The earlier zero-row check guarantees that First and Last have an element
        ' here.
        Dim dtDateList As List(Of Date) = dt.Rows.
        Cast(Of DataRow).
        Select(Function(x) CDate(x(1))).
        OrderBy(Function(q) q).
        ToList()
        progressBox.Text = "Ready ..."
        ' acType is always "CC" and accountNumber is always Nothing; startDate and endDate span
        ' every loaded row.
        Return New Dictionary(Of String, Object) From {
            {"startDate", dtDateList.First()},
            {"endDate", dtDateList.Last()},
            {"acType", "CC"},
            {"multiCurrency", (DtValues.Count > 1)},
            {"accountNumber", Nothing}
        }

    End Function

    ''' <summary>
    ''' Adds a payee unless a row with the same trimmed name, cut to 32 characters, already exists; the comparison is
    ''' case-sensitive. Name and city are cut to 32 characters, state to 5 and postcode to 11.
    ''' An empty city, state or postcode leaves its column unset. payeeTable must already have
    ''' been set by LoadFile. Every failure, including a null argument, is swallowed and True is
    ''' still returned, so the result never shows whether a row was added.
    ''' </summary>
    Public Function addPayee(ByVal name As String,
                              ByVal city As String,
                              ByVal [state] As String,
                              ByVal code As String) As Boolean
        Try

            ' A 40-character name is stored as its first 32 characters after trimming, and that
            ' cut value is what the duplicate test compares.
            Dim payeeName As String = limit_32.Match(name.Trim).Value
            ' Collects every existing NAME on each call, so each add scans the whole payee table.
            If Not payeeTable.Rows.Cast(Of DataRow).ToList().Select(Function(x) CStr(x("NAME"))).ToList().Contains(payeeName) Then
                Dim nRow As DataRow = payeeTable.NewRow
                nRow("NAME") = payeeName
                ' City uses the same 32-character cut as the name.
                If Not String.IsNullOrEmpty(city.Trim) Then nRow("CITY") = limit_32.Match(city.Trim).Value
                If Not String.IsNullOrEmpty([state].Trim) Then nRow("STATE") = limit_5.Match([state].Trim).Value
                If Not String.IsNullOrEmpty(code.Trim) Then nRow("POSTALCODE") = limit_11.Match(code.Trim).Value
                payeeTable.Rows.Add(nRow)
            End If
        Catch ex As Exception
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Guesses a file's encoding by comparing its first bytes with byte-order marks, and falls back
    ''' to ASCII when none matches. It opens the file itself, so a file that does not exist or
    ''' cannot be read throws to the caller.
    ''' </summary>
    Public Shared Function GetEncoding(ByVal filename As String) As System.Text.Encoding
        ' Four bytes, the longest mark tested. Entries that are not read stay zero, so a file
        ' shorter than four bytes is compared with zeros in the unread places.
        Dim bom As Byte() = New Byte(3) {} 'Read the BOM
        Using file As New FileStream(filename, FileMode.Open, FileAccess.Read)
            ' The count that Read returns is not checked.
            file.Read(bom, 0, 4)
        End Using 'Analyze the BOM
        If bom(0) = &H2B AndAlso bom(1) = &H2F AndAlso bom(2) = &H76 Then
            Return System.Text.Encoding.UTF7
        ElseIf bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
            Return System.Text.Encoding.UTF8
        ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = &H0 AndAlso bom(3) = &H0 Then
            Return System.Text.Encoding.UTF32
        ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then
            Return System.Text.Encoding.Unicode
        ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then
            Return System.Text.Encoding.BigEndianUnicode
        ElseIf bom(0) = &H0 AndAlso bom(1) = &H0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then
            Return New System.Text.UTF32Encoding(True, True)
        Else
            ' Any file without one of these marks, including UTF-8 text without a mark, is
            ' reported as ASCII.
            Return System.Text.Encoding.ASCII
        End If
    End Function

End Class
