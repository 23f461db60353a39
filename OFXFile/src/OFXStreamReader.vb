' Streams the child elements of an XML document from a StringReader, yielding one XElement at a
' time without loading the whole document. StreamRootChildDoc is the enumerable side, and each
' GetEnumerator call builds a new StreamChildEnumerator over the same StringReader instance. The
' enumerator opens an XmlReader, moves to the root element, and MoveNext pulls each child subtree
' with XNode.ReadFrom. All enumerators from one StreamRootChildDoc share that StringReader, so
' they also share its read position.
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO

Public Class StreamRootChildDoc 
    Implements IEnumerable(Of XElement)
    
    Private _stringReader As StringReader
    
    Sub New(ByVal stringReader As StringReader)
        _stringReader = stringReader
    End Sub
    
    Public Function GetEnumerator() As IEnumerator(Of XElement) Implements IEnumerable(Of XElement).GetEnumerator
        Dim childEnumerator As IEnumerator(Of XElement) = New StreamChildEnumerator(_stringReader)
        Return childEnumerator
    End Function
    
    Public Function GetEnumerator1() As System.Collections.IEnumerator
        Return GetEnumerator()
    End Function
    
    Private Function System_Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.GetEnumerator1
    End Function
End Class

Public Class StreamChildEnumerator 
    Implements IEnumerator(Of XElement)
    
    Private _current As XElement
    
    Private _reader As XmlReader
    
    Private _stringReader As StringReader
    
    ''' <summary>
    ''' True when XNode.ReadFrom has already moved the reader past an element, so MoveNext must
    ''' examine the current node before calling Read again.
    ''' </summary>
    Private _readerAdvanced As Boolean
    
    Private disposedValue As Boolean
    
    Sub New(ByVal stringReader As StringReader)
        _stringReader = stringReader
        _reader = XmlReader.Create(_stringReader)
        ' Leaves the reader on the root element, so the first Read in MoveNext moves to the root's
        ' first child.
        _reader.MoveToContent
    End Sub
    
    Public ReadOnly Property Current As XElement Implements IEnumerator(Of XElement).Current
        Get
            Return _current
        End Get
    End Property
    
    Private ReadOnly Property System_Collections_IEnumerator_Current As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Me.Current
        End Get
    End Property
        
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Do While _readerAdvanced OrElse _reader.Read
            _readerAdvanced = False
            Select Case _reader.NodeType
                Case XmlNodeType.Element
                    Try 
                        Dim el As XElement = TryCast(XNode.ReadFrom(_reader), XElement)
                        ' ReadFrom consumed the whole subtree and left the reader on the node
                        ' after it; without this flag the next Read would skip an adjacent sibling
                        ' element.
                        _readerAdvanced = True
                        If (Not (el)  Is  Nothing) Then
                            _current = el
                            Return True
                        End If
                        
                    Catch ex As Exception
                        Throw
                    End Try
                    
            End Select
            
        Loop
        
        ' Reached once Read returns False at the end of the input.
        Return False
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        _reader = XmlReader.Create(_stringReader)
        _reader.MoveToContent
        _readerAdvanced = False
    End Sub
    
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If (Not (Me.disposedValue) ) Then
            If (disposing) Then
                _reader.Close
            End If
            
        End If
        
        ' Set even when disposing is False, so later calls do not close the reader again.
        Me.disposedValue = true
    End Sub
    
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(true)
        GC.SuppressFinalize(Me)
    End Sub
End Class
