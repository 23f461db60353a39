''' <summary>
''' Keeps four collections in shared fields: a map of maps from string to date to decimal, a map of
''' string-to-string maps, a payee DataTable and a string-to-string map. Each is held in My.Settings
''' as a JSON string (SerialFX, SerializedAcs, SerializedPayees, SerializedCommon) and is built from
''' that string on first use. Any property getter that finds its field Nothing calls
''' InitializeDictionary, which takes a lock and fills every field still Nothing. When parsing
''' fails, or the setting is empty, the field gets an empty default and the failure is logged. The
''' shared constructor hooks SettingsLoaded and SettingsSaving, and on save every field is turned
''' back into JSON and written into its setting, so changes made through the properties persist.
''' </summary>
Public Class SerializedSettings

    ''' <summary>
    ''' Serialises InitializeDictionary so two threads that both see a Nothing field build each
    ''' collection once. Only loading takes it; the saving handler and the getters do not.
    ''' </summary>
    Private Shared _initLock As New Object
    ''' <summary>
    ''' Nothing means not yet loaded. After InitializeDictionary it holds either the parsed SerialFX
    ''' content or an empty dictionary, and HandleSettingsSaving writes this same object back.
    ''' </summary>
    Private Shared _fxDictionary As Dictionary(Of String, Dictionary(Of Date, Decimal))
    ''' <summary>
    ''' Same lifecycle as _fxDictionary, backed by SerializedAcs; inner maps are string to string.
    ''' </summary>
    Private Shared _accountsDictionary As Dictionary(Of String, Dictionary(Of String, String))

    ''' <summary>
    ''' Returns the live dictionary, not a copy, so edits by callers are what the next settings save
    ''' writes to SerialFX. The Nothing check runs without the lock, but InitializeDictionary checks
    ''' again inside it, so a race only costs an extra lock wait.
    ''' </summary>
    Public Shared ReadOnly Property FXDictionary As Dictionary(Of String, Dictionary(Of Date, Decimal))
        Get
            'initialise only when needed, block until ready
            If _fxDictionary Is Nothing Then InitializeDictionary()

            Return _fxDictionary
        End Get
    End Property
    ''' <summary>
    ''' Same contract as FXDictionary, persisted through SerializedAcs.
    ''' </summary>
    Public Shared ReadOnly Property AccountsDictionary As Dictionary(Of String, Dictionary(Of String, String))
        Get
            'initialise only when needed, block until ready
            If _accountsDictionary Is Nothing Then InitializeDictionary()

            Return _accountsDictionary
        End Get
    End Property

    ''' <summary>
    ''' A shared constructor runs once, before the first use of any shared member, so the handlers
    ''' are attached only from that point. A SettingsLoaded raised earlier does not reach
    ''' HandleSettingsLoad, and the getters' lazy load covers that case.
    ''' </summary>
    Shared Sub New()
        ' On a settings reload, fills any collection still missing; ones already in memory are
        ' kept and not reread.
        AddHandler My.Settings.SettingsLoaded, AddressOf HandleSettingsLoad
        ' Makes every settings save copy the current in-memory collections into their JSON
        ' settings first.
        AddHandler My.Settings.SettingsSaving, AddressOf HandleSettingsSaving
    End Sub

#Region "Settings related"
    ''' <summary>
    ''' Built either by IniPayeeTable or by deserialising SerializedPayees. In the second case its
    ''' columns are those stored in the JSON, not necessarily the ones IniPayeeTable defines.
    ''' </summary>
    Private Shared _mpayeeTable As System.Data.DataTable 'field not visible outside the system

    ''' <summary>
    ''' Collocation of unique payees
    ''' </summary>
    Public Shared ReadOnly Property PayeeTable As System.Data.DataTable
        Get
            ' Like the other getters, this triggers a load of all four collections, not just the
            ' payee table.
            If _mpayeeTable Is Nothing Then InitializeDictionary()

            Return _mpayeeTable
        End Get
    End Property
#End Region


    ''' <summary>
    ''' Backed by SerializedCommon; Nothing until InitializeDictionary runs.
    ''' </summary>
    Private Shared _commonDictionary As Dictionary(Of String, String)

    ''' <summary>
    ''' Live dictionary; edits reach SerializedCommon on the next settings save.
    ''' </summary>
    Public Shared ReadOnly Property CommonDictionary As Dictionary(Of String, String)
        Get
            If _commonDictionary Is Nothing Then InitializeDictionary()

            Return _commonDictionary
        End Get
    End Property

    ''' <summary>
    ''' Handles each of the four collections in turn with the same pattern. A field already set is
    ''' left alone. An empty setting gives an empty default without logging. Otherwise the setting
    ''' string is written into a memory stream, rewound and parsed. One of the caught exception
    ''' types leaves a fresh default and a log entry; any other exception type propagates, leaving
    ''' the later fields Nothing.
    ''' </summary>
    Private Shared Sub InitializeDictionary()
        'read from settings here
        SyncLock _initLock
            ' A DataContractJsonSerializer is bound to one root type, so each branch below creates
            ' its own for the type it reads.
            Dim jssr As Runtime.Serialization.Json.DataContractJsonSerializer = Nothing

            If _fxDictionary Is Nothing Then 'Initialise Currency Exchange rate list
                'if nothing was loaded from settings then recreate the list from persisted storage
                If String.IsNullOrEmpty(My.Settings.SerialFX) Then
                    ' An unset or empty SerialFX is the first-run case: start with no entries and
                    ' log nothing.
                    _fxDictionary = New Dictionary(Of String, Dictionary(Of Date, Decimal))
                Else
                    Dim originalError As Exception
                    ' The stored JSON must describe exactly this nested type; JSON of another
                    ' shape fails in ReadObject and is caught below.
                    jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of Date, Decimal)))) 'recreate our list

                    Using msec As New IO.MemoryStream()
                        Try
                            ' StreamWriter defaults to UTF-8, which the JSON reader accepts, so
                            ' the text can be parsed straight from the stream bytes.
                            Using wter As New IO.StreamWriter(msec)
                                wter.Write(My.Settings.SerialFX)
                                ' Flush pushes the buffered text into msec before it is read;
                                ' without it the stream could still be empty or partial when
                                ' parsing starts.
                                wter.Flush()

                                ' Writing leaves the position at the end; rewinding lets
                                ' ReadObject see the JSON from its first byte.
                                msec.Position = 0
                                _fxDictionary = CType(jssr.ReadObject(msec), Dictionary(Of String, Dictionary(Of Date, Decimal)))
                            End Using

                        Catch ex As ArgumentNullException
                            ' ArgumentNullException and ArgumentOutOfRangeException derive from
                            ' ArgumentException, so they must come before its catch;
                            ' EncoderFallbackException also derives from it.
                            originalError = ex
                        Catch ae As ArgumentOutOfRangeException
                            originalError = ae
                        Catch oe As ObjectDisposedException
                            originalError = oe
                        Catch oe As NotSupportedException
                            originalError = oe
                        Catch ee As IO.IOException
                            originalError = ee
                        Catch ex As Text.EncoderFallbackException
                            originalError = ex
                        Catch ex As ArgumentException
                            ' Catches any remaining ArgumentException not matched by the more
                            ' specific handlers above.
                            originalError = ex
                        Catch se As Runtime.Serialization.SerializationException
                            originalError = se

                        End Try

                        ' On a parse failure the field gets an empty dictionary. The bad string
                        ' stays in SerialFX only until the next save, which overwrites it with the
                        ' JSON of this empty dictionary.
                        If Not IsNothing(originalError) Then
                            _fxDictionary = New Dictionary(Of String, Dictionary(Of Date, Decimal))

                            My.Application.Log.WriteException(originalError, TraceEventType.Error,
                                                              "Exception initialising settings: FX Dictionary.")
                        End If
                    End Using

                    originalError = Nothing
                End If
            End If

            ' Same steps as the FX branch, except that the failure check sits inside the writer's
            ' Using block, so the fallback is set before the stream is disposed.
            If _accountsDictionary Is Nothing Then 'Initialise accounts list
                'if nothing was loaded from settings then recreate the list from persisted storage
                If String.IsNullOrEmpty(My.Settings.SerializedAcs) Then
                    _accountsDictionary = New Dictionary(Of String, Dictionary(Of String, String))
                Else
                    Dim originalError As Exception
                    ' The stored accounts JSON must be a map of string to string-to-string maps.
                    jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String, String)))) 'recreate our list

                    Using msec As New IO.MemoryStream()
                        Using wter As New IO.StreamWriter(msec)
                            Try
                                wter.Write(My.Settings.SerializedAcs)
                                wter.Flush()

                                ' Rewind after writing so parsing starts at the beginning of the
                                ' text.
                                msec.Position = 0
                                _accountsDictionary = CType(jssr.ReadObject(msec), Dictionary(Of String, Dictionary(Of String, String)))

                            Catch ex As ArgumentNullException
                                originalError = ex
                            Catch ae As ArgumentOutOfRangeException
                                originalError = ae
                            Catch oe As ObjectDisposedException
                                originalError = oe
                            Catch oe As NotSupportedException
                                originalError = oe
                            Catch ee As IO.IOException
                                originalError = ee
                            Catch ex As Text.EncoderFallbackException
                                originalError = ex
                            Catch ex As ArgumentException
                                ' Reached only by ArgumentException subtypes not caught by the
                                ' handlers above it.
                                originalError = ex
                            Catch se As Runtime.Serialization.SerializationException
                                originalError = se
                            End Try

                            ' Fallback to an empty accounts map; the next save then replaces
                            ' SerializedAcs with that empty map.
                            If Not IsNothing(originalError) Then
                                _accountsDictionary = New Dictionary(Of String, Dictionary(Of String, String))

                                My.Application.Log.WriteException(originalError, TraceEventType.Error,
                                                                  "Exception initialising settings: Accounts Dictionary.")
                            End If
                        End Using
                    End Using

                    originalError = Nothing
                End If
            End If


            ' The payee table's default comes from IniPayeeTable rather than a bare DataTable, so
            ' a first run gets the expected columns and column defaults.
            If _mpayeeTable Is Nothing Then    ''Initialise payee list
                If String.IsNullOrEmpty(My.Settings.SerializedPayees) Then
                    _mpayeeTable = IniPayeeTable()
                Else
                    Dim originalError As Exception
                    ' Deserialises a DataTable as a whole; the table returned does not pass
                    ' through IniPayeeTable.
                    jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Data.DataTable)) 'recreate our list
                    Using msec As New IO.MemoryStream()
                        Using wter As New IO.StreamWriter(msec)
                            Try
                                wter.Write(My.Settings.SerializedPayees)
                                wter.Flush()

                                msec.Position = 0
                                ' Replaces the default entirely, so column settings such as the
                                ' COUNTRY default come from what was stored, not from the current
                                ' culture.
                                _mpayeeTable = CType(jssr.ReadObject(msec), Data.DataTable)

                            Catch ex As ArgumentNullException
                                originalError = ex
                            Catch ae As ArgumentOutOfRangeException
                                originalError = ae
                            Catch oe As ObjectDisposedException
                                originalError = oe
                            Catch oe As NotSupportedException
                                originalError = oe
                            Catch ee As IO.IOException
                                originalError = ee
                            Catch ex As Text.EncoderFallbackException
                                originalError = ex
                            Catch ex As ArgumentException
                                originalError = ex
                            Catch se As Runtime.Serialization.SerializationException
                                originalError = se
                            End Try

                            If Not IsNothing(originalError) Then
                                ' A failed parse falls back to a fresh empty table with the
                                ' standard columns, so callers still receive a usable schema.
                                ' IniPayeeTable can itself throw here, outside the Try.
                                _mpayeeTable = IniPayeeTable()

                                My.Application.Log.WriteException(originalError, TraceEventType.Error, "Exception initialising settings: Payee list.")
                            End If
                        End Using
                    End Using
                    originalError = Nothing
                End If
            End If

            ' Same pattern again for the string-to-string map stored in SerializedCommon.
            If _commonDictionary Is Nothing Then 'Initialise Common Script list
                If String.IsNullOrEmpty(My.Settings.SerializedCommon) Then
                    _commonDictionary = New Dictionary(Of String, String)
                Else
                    Dim originalError As Exception
                    ' The stored JSON must be a flat string-to-string map.
                    jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, String))) 'recreate our list

                    Using msec As New IO.MemoryStream()
                        Using wter As New IO.StreamWriter(msec)
                            Try
                                wter.Write(My.Settings.SerializedCommon)
                                wter.Flush()

                                ' Rewind so ReadObject parses from the start of the written text.
                                msec.Position = 0
                                _commonDictionary = CType(jssr.ReadObject(msec), Dictionary(Of String, String))

                            Catch ex As ArgumentNullException
                                originalError = ex
                            Catch ae As ArgumentOutOfRangeException
                                originalError = ae
                            Catch oe As ObjectDisposedException
                                originalError = oe
                            Catch oe As NotSupportedException
                                originalError = oe
                            Catch ee As IO.IOException
                                originalError = ee
                            Catch ex As Text.EncoderFallbackException
                                originalError = ex
                            Catch ex As ArgumentException
                                ' Catches ArgumentException subtypes not caught by the handlers
                                ' above it.
                                originalError = ex
                            Catch se As Runtime.Serialization.SerializationException
                                originalError = se
                            End Try

                            If Not IsNothing(originalError) Then
                                ' Empty fallback; the bad SerializedCommon text is overwritten
                                ' with this empty map on the next save.
                                _commonDictionary = New Dictionary(Of String, String)

                                My.Application.Log.WriteException(originalError, TraceEventType.Error,
                                                                  "Exception initialising settings: Common scripts Dictionary.")
                            End If
                        End Using
                    End Using
                End If
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Takes the lock only when at least one collection is missing. Fields already set keep their
    ''' in-memory content even if the reloaded settings hold newer text.
    ''' </summary>
    Private Shared Sub HandleSettingsLoad(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If _fxDictionary Is Nothing OrElse _accountsDictionary Is Nothing OrElse _mpayeeTable Is Nothing OrElse _commonDictionary Is Nothing Then
            InitializeDictionary()
        End If
        ' Waiting for finalizers before Collect lets objects released by finalizers be reclaimed
        ' in the same pass.
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Declared with EventArgs although SettingsSaving passes CancelEventArgs; VB's relaxed
    ''' delegate conversion allows this in AddHandler. Each collection is serialised in its own Try,
    ''' so a failure on one is logged and the rest are still written. The setting that failed keeps
    ''' its previous string.
    ''' </summary>
    Private Shared Sub HandleSettingsSaving(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim jssr As Runtime.Serialization.Json.DataContractJsonSerializer
        ' The serializer type must match the one used when loading, or the next load cannot parse
        ' the saved text.
        jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of Date, Decimal)))) 'write the dictionary
        Try
            Dim msec As New IO.MemoryStream()
            ' Writes the live dictionary as UTF-8 JSON into the stream.
            jssr.WriteObject(msec, _fxDictionary)
            ' Rewind so the reader returns the whole JSON text, not the empty tail after the write
            ' position.
            msec.Position = 0

            ' Disposing the reader also closes msec; the Close below then acts on a stream already
            ' closed, which a stream permits.
            Using rdr As New IO.StreamReader(msec)
                ' Assigning the setting here, during SettingsSaving, puts the fresh JSON into the
                ' values the provider stores.
                My.Settings.SerialFX = rdr.ReadToEnd
            End Using
            msec.Close()

        Catch iod As System.IO.InvalidDataException
            My.Application.Log.WriteException(iod, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch se As Runtime.Serialization.SerializationException
            My.Application.Log.WriteException(se, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch qee As ServiceModel.QuotaExceededException
            My.Application.Log.WriteException(qee, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch aoeex As ArgumentOutOfRangeException
            ' ArgumentOutOfRangeException and ArgumentNullException are caught before their base
            ' ArgumentException, or their handlers could not be reached.
            My.Application.Log.WriteException(aoeex, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch ane As ArgumentNullException
            My.Application.Log.WriteException(ane, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch ae As ArgumentException
            My.Application.Log.WriteException(ae, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        Catch ode As ObjectDisposedException
            My.Application.Log.WriteException(ode, TraceEventType.Error,
                                              "Exception saving settings: FX Dictionary.")
        End Try


        'Accounts
        Try
            ' Accounts use the same type as the load path, so the saved text round-trips through
            ' InitializeDictionary.
            jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String, String)))) 'write the dictionary
            Using memSerializedAcs As New IO.MemoryStream()
                jssr.WriteObject(memSerializedAcs, _accountsDictionary)
                ' Rewind before reading the serialised accounts back out as text.
                memSerializedAcs.Position = 0

                Using rdr As New IO.StreamReader(memSerializedAcs)
                    ' Replaces SerializedAcs with the JSON of the current accounts map.
                    My.Settings.SerializedAcs = rdr.ReadToEnd
                End Using
            End Using

        Catch iod As System.IO.InvalidDataException
            My.Application.Log.WriteException(iod, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch se As Runtime.Serialization.SerializationException
            My.Application.Log.WriteException(se, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch qee As ServiceModel.QuotaExceededException
            My.Application.Log.WriteException(qee, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch aoeex As ArgumentOutOfRangeException
            My.Application.Log.WriteException(aoeex, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch ane As ArgumentNullException
            My.Application.Log.WriteException(ane, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch ae As ArgumentException
            My.Application.Log.WriteException(ae, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        Catch ode As ObjectDisposedException
            My.Application.Log.WriteException(ode, TraceEventType.Error,
                                              "Exception saving settings: Accounts Dictionary.")
        End Try

        'Payee list
        Try
            ' Serialises the whole DataTable, so its columns travel with the rows and come back on
            ' the next load.
            jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Data.DataTable))
            Using mstr As New IO.MemoryStream()
                jssr.WriteObject(mstr, _mpayeeTable)
                ' Rewind so ReadToEnd returns the full payee JSON.
                mstr.Position = 0

                Using rdr As New IO.StreamReader(mstr)
                    ' Replaces SerializedPayees with the JSON of the current table.
                    My.Settings.SerializedPayees = rdr.ReadToEnd
                End Using
            End Using
        Catch iod As System.IO.InvalidDataException
            My.Application.Log.WriteException(iod, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch se As Runtime.Serialization.SerializationException
            My.Application.Log.WriteException(se, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch qee As ServiceModel.QuotaExceededException
            My.Application.Log.WriteException(qee, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch aoeex As ArgumentOutOfRangeException
            My.Application.Log.WriteException(aoeex, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch ane As ArgumentNullException
            My.Application.Log.WriteException(ane, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch ae As ArgumentException
            My.Application.Log.WriteException(ae, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        Catch ode As ObjectDisposedException
            My.Application.Log.WriteException(ode, TraceEventType.Error,
                                              "Exception saving settings:  Payee list.")
        End Try

        'Common Script list
        Try
            ' Same round-trip type as the load branch for SerializedCommon.
            jssr = New Runtime.Serialization.Json.DataContractJsonSerializer(GetType(Dictionary(Of String, String))) 'write the dictionary
            Using memSerializedCommon As New IO.MemoryStream()
                jssr.WriteObject(memSerializedCommon, _commonDictionary)
                ' Rewind before turning the bytes back into a string.
                memSerializedCommon.Position = 0

                Using rdr As New IO.StreamReader(memSerializedCommon)
                    ' Replaces SerializedCommon with the JSON of the current map.
                    My.Settings.SerializedCommon = rdr.ReadToEnd
                End Using
            End Using

        Catch iod As System.IO.InvalidDataException
            My.Application.Log.WriteException(iod, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch se As Runtime.Serialization.SerializationException
            My.Application.Log.WriteException(se, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch qee As ServiceModel.QuotaExceededException
            My.Application.Log.WriteException(qee, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch aoeex As ArgumentOutOfRangeException
            My.Application.Log.WriteException(aoeex, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch ane As ArgumentNullException
            My.Application.Log.WriteException(ane, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch ae As ArgumentException
            My.Application.Log.WriteException(ae, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        Catch ode As ObjectDisposedException
            My.Application.Log.WriteException(ode, TraceEventType.Error,
                                              "Exception saving settings:  Common scripts Dictionary.")
        End Try

        ' Forces a collection after the serialisation buffers are released, the same way as after
        ' loading.
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub


#Region "Data Table Initialisation"
    ''' <summary>
    ''' Builds an empty table named PayeeTable with eight typed columns and no rows. Rows made with
    ''' NewRow pick up the column defaults. For example, in culture en-GB, RegionInfo gives GBR, so
    ''' COUNTRY starts as GBR and ADDR1, CITY, STATE, POSTALCODE and PHONE start as N/A.
    ''' </summary>
    Private Shared Function IniPayeeTable() As System.Data.DataTable 'only way to initialise our list is through this function
        ' RegionInfo needs a specific culture name. A neutral one such as en makes this
        ' constructor throw ArgumentException, which no caller in this class catches.
        Dim tempRegion As New System.Globalization.RegionInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
        Dim dt As New System.Data.DataTable("PayeeTable")

        ' ID counts up from seed 0 in steps of 1, so the first three rows get 0, 1 and 2. NAME
        ' allows DBNull and has no default. COUNTRY and PHONE reject DBNull but always start with
        ' a default value.
        dt.Columns.AddRange(
                    {New System.Data.DataColumn() With {.ColumnName = "ID",
                                                  .Caption = "Record ID",
                                                  .DataType = GetType(Integer),
                                                  .AllowDBNull = False,
                                                  .AutoIncrement = True,
                                                  .AutoIncrementSeed = 0,
                                                  .AutoIncrementStep = 1},
                     New System.Data.DataColumn() With {.ColumnName = "NAME",
                                                  .Caption = "Payee Name",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = True},
                     New System.Data.DataColumn() With {.ColumnName = "ADDR1",
                                                  .Caption = "Address",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = True,
                                                  .DefaultValue = "N/A"},
                     New System.Data.DataColumn() With {.ColumnName = "CITY",
                                                  .Caption = "City",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = True,
                                                  .DefaultValue = "N/A"},
                     New System.Data.DataColumn() With {.ColumnName = "STATE",
                                                  .Caption = "State",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = True,
                                                  .DefaultValue = "N/A"},
                     New System.Data.DataColumn() With {.ColumnName = "POSTALCODE",
                                                  .Caption = "Post Code",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = True,
                                                  .DefaultValue = "N/A"},
                     New System.Data.DataColumn() With {.ColumnName = "COUNTRY",
                                                  .Caption = "Country",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = False, .DefaultValue = tempRegion.ThreeLetterISORegionName},
                     New System.Data.DataColumn() With {.ColumnName = "PHONE",
                                                  .Caption = "Tel / email",
                                                  .DataType = GetType(String),
                                                  .AllowDBNull = False,
                                                  .DefaultValue = "N/A"}})

        ' Returns the table with schema only; rows are added by callers through PayeeTable.
        Return dt
    End Function
#End Region

End Class
