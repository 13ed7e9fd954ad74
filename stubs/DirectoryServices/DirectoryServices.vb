' Stand-in for System.DirectoryServices under Mono, whose own copy throws on DirectorySearcher.Sort
' and returns every value as a String. Only the members that the site calls; the protocol is handed
' on to Novell.Directory.Ldap. DirectoryEntry() binds anonymously to localhost:389 and searches below
' the naming context that the server's rootDSE names. Values that are UTF-8 text come back as String,
' others as Byte(); Sort orders the results on the loaded values.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Novell.Directory.Ldap

''' <summary>
''' Mirrors the System.DirectoryServices members the site calls: a DirectoryEntry opens the
''' connection and reads the naming context, and DirectorySearcher.FindAll runs one LDAP search
''' below it and wraps each entry as a SearchResult. When Sort.PropertyName is set, FindAll orders
''' the results on each one's first value of that property, compared case-insensitively in the
''' current culture.
''' </summary>
Public Enum SearchScope
    Base
    OneLevel
    Subtree
End Enum

Public Enum SortDirection
    Ascending
    Descending
End Enum

Public Class SortOption
    Public Property PropertyName As String
    Public Property Direction As SortDirection
End Class

Public Class DirectoryEntry
    Implements IDisposable

    Friend ReadOnly Connection As New LdapConnection
    Friend ReadOnly NamingContext As String

    Public Sub New()
        Connection.Connect("localhost", 389)
        NamingContext = Connection.Read("", New String() {"namingContexts"}).getAttribute("namingContexts").StringValue
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connection.Disconnect()
    End Sub
End Class

Public Class DirectorySearcher
    Implements IDisposable

    Private ReadOnly searchRoot As DirectoryEntry

    Public Sub New(searchRoot As DirectoryEntry)
        Me.searchRoot = searchRoot
    End Sub

    Public Property Filter As String
    Public Property SearchScope As SearchScope = SearchScope.Subtree
    Public ReadOnly Property PropertiesToLoad As New StringCollection
    Public ReadOnly Property Sort As New SortOption

    Public Function FindAll() As SearchResultCollection
        Dim attributes(PropertiesToLoad.Count - 1) As String
        PropertiesToLoad.CopyTo(attributes, 0)
        Dim found As LdapSearchResults = searchRoot.Connection.Search(searchRoot.NamingContext, SearchScope, Filter, attributes, False)
        Dim results As New List(Of SearchResult)
        While found.hasMore()
            results.Add(New SearchResult(found.next()))
        End While
        If Sort.PropertyName IsNot Nothing Then
            Dim sign As Integer = If(Sort.Direction = SortDirection.Descending, -1, 1)
            results.Sort(Function(a, b) sign * String.Compare(a.SortKey(Sort.PropertyName), b.SortKey(Sort.PropertyName), StringComparison.CurrentCultureIgnoreCase))
        End If
        Return New SearchResultCollection(results)
    End Function

    Public Function FindOne() As SearchResult
        Dim results As SearchResultCollection = FindAll()
        Return If(results.Count > 0, results(0), Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SearchResultCollection
    Inherits ReadOnlyCollection(Of SearchResult)
    Implements IDisposable

    Friend Sub New(results As IList(Of SearchResult))
        MyBase.New(results)
    End Sub

    ''' <summary>
    ''' Empty in this stub, whereas the System.DirectoryServices collection frees its underlying
    ''' search handle here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

Public Class SearchResult
    Private Shared ReadOnly Utf8 As New Text.UTF8Encoding(False, True)

    Public ReadOnly Property Properties As New ResultPropertyCollection

    Friend Sub New(entry As LdapEntry)
        For Each attribute As LdapAttribute In entry.getAttributeSet()
            Dim values As New List(Of Object)
            For Each value As SByte() In attribute.ByteValueArray
                Dim bytes(value.Length - 1) As Byte
                Buffer.BlockCopy(value, 0, bytes, 0, value.Length)
                Try
                    values.Add(Utf8.GetString(bytes))
                Catch ex As Text.DecoderFallbackException
                    values.Add(bytes)
                End Try
            Next
            Properties.Values.Add(attribute.Name, New ResultPropertyValueCollection(values))
        Next
    End Sub

    Friend Function SortKey(name As String) As String
        Dim values As ResultPropertyValueCollection = Properties(name)
        Return If(values.Count > 0, values(0).ToString(), "")
    End Function
End Class

Public Class ResultPropertyCollection
    Friend ReadOnly Values As New Dictionary(Of String, ResultPropertyValueCollection)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>A missing attribute gives an empty collection.</summary>
    Default Public ReadOnly Property Item(name As String) As ResultPropertyValueCollection
        Get
            Dim found As ResultPropertyValueCollection = Nothing
            Return If(Values.TryGetValue(name, found), found, New ResultPropertyValueCollection(New List(Of Object)))
        End Get
    End Property

    Public Function Contains(name As String) As Boolean
        Return Values.ContainsKey(name)
    End Function
End Class

Public Class ResultPropertyValueCollection
    Inherits ReadOnlyCollection(Of Object)

    Friend Sub New(values As IList(Of Object))
        MyBase.New(values)
    End Sub
End Class
