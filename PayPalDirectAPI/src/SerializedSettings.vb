Imports System.IO
Imports System.Runtime.Serialization.Json

''' <summary>
''' Keeps saved balances between sessions as a JSON string in My.Settings.Balances.
''' </summary>
Public NotInheritable Class SerializedSettings
    
    Private Shared _balancesDictionary As Dictionary(Of String, Dictionary(Of String, List(Of String)))
    Private Shared _initLock As Object = New Object()

    ''' <summary>
    ''' The check outside the lock skips locking once the dictionary is loaded.
    ''' </summary>
    Public Shared ReadOnly Property BalancesDictionary() As Dictionary(Of String, Dictionary(Of String, List(Of String)))
        Get
            ' Check to see if the dictionary object was already initialized.
            If _balancesDictionary Is Nothing Then
                ' Initialize the dictionary object.
                ' The dictionary is stored as a JSON string in the settings and
                ' loaded from that string when the property is accessed for the first time.
                InitializeDictionary()
            End If
            ' Return the initialized settings dictionary.
            Return _balancesDictionary
        End Get
    End Property

    Private Shared Sub InitializeDictionary()
        ' Lock the initialization.
        ' This ensures that the code is thread-safe and that the static variable
        ' is initialized only once.
        SyncLock _initLock
            ' Declare an instance of the serializer.
            Dim serializer As DataContractJsonSerializer = Nothing
            ' Checked again inside the lock because another thread may have loaded the dictionary
            ' between the outer check and taking the lock.
            If _balancesDictionary Is Nothing Then
                ' If the value of the static variable has not changed,
                ' then initialize it, as shown below.
                If (String.IsNullOrEmpty(My.Settings.Balances)) Then

                    ' If the saved information cannot be found,
                    ' then create a new instance of the dictionary.
                    _balancesDictionary = New Dictionary(Of String, Dictionary(Of String, List(Of String)))()
                Else
                    ' If saved information is found, then the instance of
                    ' the serializer can now be initialized.
                    serializer = New DataContractJsonSerializer(GetType(Dictionary(Of String, Dictionary(Of String,
                                                                                                        List(Of String)))))
                    ' Create a reader, read the JSON information,
                    ' and use the serializer to deserialize it.
                    Dim streamReader As MemoryStream = New MemoryStream
                    ' Disposing the writer also closes the memory stream, so reading has to finish
                    ' inside this block.
                    Using stwriter As StreamWriter = New StreamWriter(streamReader)
                        stwriter.Write(My.Settings.Balances)
                        ' Flush first, or the text stays buffered in the writer and the stream is
                        ' empty.
                        stwriter.Flush()
                        streamReader.Position = 0
                        ' Malformed JSON throws here, which leaves the field Nothing, so the next
                        ' access tries again.
                        _balancesDictionary = CType(serializer.ReadObject(streamReader),
                                                    Dictionary(Of String, Dictionary(Of String, List(Of String))))
                    End Using
                End If
            End If
        End SyncLock
    End Sub

    ' Handles the settings loading and ensures that the
    ' dictionary is initialized if the loading does not occur.
    Private Shared Sub HandleSettingsLoad(ByVal sender As Object, ByVal e As EventArgs)
        ' Check to see if there are no settings.
        If _balancesDictionary Is Nothing Then
            InitializeDictionary()
        End If
    End Sub

    ' Handles the settings saving and ensures that the settings
    ' are serialized before the event occurs.
    Private Shared Sub HandleSettingsSaving(ByVal sender As Object, ByVal e As EventArgs)
        ' Define the serializer.
        Dim serializer As DataContractJsonSerializer = New DataContractJsonSerializer(
            GetType(Dictionary(Of String, Dictionary(Of String, List(Of String)))))
        ' Serialize the information into a memory stream,
        ' read it back as a string, and save it to the property.
        Dim stream As MemoryStream = New MemoryStream
        serializer.WriteObject(stream, _balancesDictionary)
        ' Rewind before reading back, or ReadToEnd starts at the end and returns an empty string.
        stream.Position = 0
        Using streamRdr As StreamReader = New StreamReader(stream)
            My.Settings.Balances = streamRdr.ReadToEnd()
        End Using
    End Sub
End Class
