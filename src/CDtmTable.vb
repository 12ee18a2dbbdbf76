Imports ICS.Libraries.Core
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Base for all tables in devices that have a specific organisation
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTable
    Inherits CTrovisTable

    ''' <summary>
    ''' Column names of a TYPE 1 table: each row holds a key and its entry.
    ''' </summary>
    Private Const KEY As String = "Key"
    Private Const ENTRY As String = "Entry"

    ''' <summary>
    ''' Initialise DtmTable class
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Initialise DtmTable with a table from the model database (used during extension)
    ''' </summary>
    ''' <param name="aTable"></param>
    Public Sub New(ByVal aTable As CTrovisTable)
        MyBase.New(aTable)
    End Sub

    ''' <summary>
    ''' Get an entry from a TYPE 1 table
    ''' </summary>
    ''' <param name="aKey">Select entry with this key</param>
    ''' <param name="aSearchColumn">Name of the column containing the key</param>
    ''' <remarks></remarks>
    Public Function GetEntryByKey(ByVal aKey As String, _
                                  ByVal aSearchColumn As String) As String
        Dim lstrValue As String = String.Empty
        ' Returns the Entry column of the row whose aSearchColumn value equals aKey. This is the
        ' same lookup as GetEntryByKeyAndColumn with the column fixed to Entry.
        MyBase.GetRefString(ENTRY, aSearchColumn, aKey, lstrValue)
        Return lstrValue
    End Function

    ''' <summary>
    ''' Get a value from a TYPE 2+ table
    ''' </summary>
    ''' <param name="aKey">Select row with this key</param>
    ''' <param name="aColumn">Select value from this column</param>
    ''' <param name="aSearchColumn">Name of the column containing the key</param>
    ''' <remarks></remarks>
    Public Function GetEntryByKeyAndColumn(ByVal aKey As String, _
                                  ByVal aColumn As String, _
                                  ByVal aSearchColumn As String) As String
        Dim lstrValue As String = String.Empty
        ' The row is found by matching aKey in aSearchColumn, and the value comes from aColumn.
        MyBase.GetRefString(aColumn, aSearchColumn, aKey, lstrValue)
        Return lstrValue
    End Function

    ''' <summary>
    ''' Get list of all entries in a TYPE 1 table
    ''' </summary>
    ''' <param name="aIgnoreEmptyKeys">When true, empty keys will be ignored</param>
    ''' <returns>Hashtable with entries indexed by their keys</returns>
    Public Function GetEntries(ByVal aIgnoreEmptyKeys As Boolean) As Hashtable
        Dim larrEntries As Hashtable

        larrEntries = New Hashtable

        Dim lstrKey As String
        Dim lstrEntry As String

        For llngIndex As Integer = 0 To MyBase.RowCount - 1
            lstrKey = MyBase.GetItemString(llngIndex, KEY)
            ' With aIgnoreEmptyKeys False, empty keys are added too. Of two rows with the same
            ' key, or two empty keys, the first row's entry is kept.
            If (lstrKey <> String.Empty OrElse Not aIgnoreEmptyKeys) AndAlso Not larrEntries.ContainsKey(lstrKey) Then
                lstrEntry = MyBase.GetItemString(llngIndex, ENTRY)
                larrEntries.Add(lstrKey, lstrEntry)
            End If
        Next

        Return larrEntries 'return value
    End Function

End Class
