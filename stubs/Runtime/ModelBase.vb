' Stand-in for the model database part of the data model library: the model base that opens the
' device's DTMDataModel.xml and the tables read from it. The file format is this stand-in's own:
'   <DTMDataModel>
'     <Block name="..."><Parameter name="..." type="Int32" value="..." Class="VALUE" .../></Block>
'     <Group id="..." Name="..."><Item key="..." type="_PARAMETER"/><Group .../></Group>
'     <Table name="..."><Row Key="..." Entry="..."/></Table>
'     <Dictionary language="1033"><Text key="...">...</Text></Dictionary>
'     <Function id="..." gui="true" printable="true" phases="Engineering"/>
'   </DTMDataModel>
Imports System.IO
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel

Namespace MIDETRA.DTM.Model.DataModel

    ''' <summary>
    ''' Reads a device data model from an XML file and serves its tables in the format described
    ''' above. Open loads the file whole and returns False after logging the error, leaving
    ''' ModelDatabase Nothing until a later Open succeeds. FindRows takes the first Table element
    ''' with a matching name and turns each Row into a dictionary of its attributes, or returns
    ''' Nothing when no table matches. The table classes wrap these row lists, so a missing column
    ''' reads as an empty string. The main table's ICONLIST entry names the table that GetIconTable
    ''' loads.
    ''' </summary>
    Public Class CModelBase
        Inherits CProcessModelBase

        Private ReadOnly m_FilePath As String
        Private ReadOnly m_EventLog As IEventLog
        Private m_Database As CTrovisModelDatabase

        Friend Sub New(ByVal astrFilePath As String, ByVal aEventLog As IEventLog)
            m_FilePath = astrFilePath
            m_EventLog = aEventLog
        End Sub

        Public Function Open() As Boolean
            Try
                Dim lDocument As New XmlDocument
                lDocument.Load(m_FilePath)
                m_Database = New CTrovisModelDatabase(lDocument)
                Return True
            Catch ex As Exception
                CTraceLog.TraceErrorCC(m_EventLog, "Cannot open data model {0}: {1}", m_FilePath, ex.Message)
                Return False
            End Try
        End Function

        Public Sub Close()
            m_Database = Nothing
        End Sub

        Public ReadOnly Property ModelDatabase() As CTrovisModelDatabase
            Get
                Return m_Database
            End Get
        End Property
    End Class

    Public Class CTrovisModelBase
        Inherits CModelBase

        ''' <summary>The database creators a protocol adds to the model; this model needs none.</summary>
        Public Class TCreators
        End Class

        Public Sub New(ByVal astrRootPath As String, ByVal astrDataModelPath As String, ByVal aVersion As CVersionDesc, _
                       ByVal anLanguage As Integer, ByVal aEventLog As IEventLog, ByVal aCreators As TCreators)
            MyBase.New(astrRootPath & astrDataModelPath, aEventLog)
        End Sub
    End Class

    Public Class CTrovisModelDatabase
        Private ReadOnly m_Document As XmlDocument

        Friend Sub New(ByVal aDocument As XmlDocument)
            m_Document = aDocument
        End Sub

        Friend ReadOnly Property Document() As XmlDocument
            Get
                Return m_Document
            End Get
        End Property

        Public ReadOnly Property Database() As CTrovisModelDatabase
            Get
                Return Me
            End Get
        End Property

        Friend Function FindRows(ByVal astrTable As String) As List(Of Dictionary(Of String, String))
            For Each lTable As XmlElement In m_Document.DocumentElement.SelectNodes("Table")
                If lTable.GetAttribute("name") <> astrTable Then Continue For
                Dim lRows As New List(Of Dictionary(Of String, String))
                For Each lRow As XmlElement In lTable.SelectNodes("Row")
                    Dim lColumns As New Dictionary(Of String, String)
                    For Each lAttribute As XmlAttribute In lRow.Attributes
                        lColumns(lAttribute.Name) = lAttribute.Value
                    Next
                    lRows.Add(lColumns)
                Next
                Return lRows
            Next
            Return Nothing
        End Function

        Public Function GetCommonTable(ByVal astrTable As String) As Object
            Dim lRows As List(Of Dictionary(Of String, String)) = FindRows(astrTable)
            If lRows Is Nothing Then Return Nothing
            Return New CTrovisTable(lRows)
        End Function

        Public Function GetThisVersionTable() As CTrovisVersionTable
            Dim lRows As List(Of Dictionary(Of String, String)) = FindRows("_VERSION")
            If lRows Is Nothing Then Return Nothing
            Return New CTrovisVersionTable(lRows)
        End Function
    End Class

    ''' <summary>A table of the model: rows of named columns.</summary>
    Public Class CTrovisTable
        Private m_Rows As New List(Of Dictionary(Of String, String))

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal aTable As CTrovisTable)
            m_Rows = aTable.m_Rows
        End Sub

        Friend Sub New(ByVal aRows As List(Of Dictionary(Of String, String)))
            m_Rows = aRows
        End Sub

        Public Function TryOpen(ByVal aDatabase As CTrovisModelDatabase, ByVal astrTable As String) As Boolean
            If aDatabase Is Nothing Then Return False
            Dim lRows As List(Of Dictionary(Of String, String)) = aDatabase.FindRows(astrTable)
            If lRows Is Nothing Then Return False
            m_Rows = lRows
            Return True
        End Function

        Public ReadOnly Property RowCount() As Integer
            Get
                Return m_Rows.Count
            End Get
        End Property

        Public Function GetItemString(ByVal anRow As Integer, ByVal astrColumn As String) As String
            Dim lValue As String = Nothing
            If m_Rows(anRow).TryGetValue(astrColumn, lValue) Then Return lValue
            Return String.Empty
        End Function

        ''' <summary>Value of astrColumn in the first row whose astrSearchColumn equals astrKey.</summary>
        Protected Sub GetRefString(ByVal astrColumn As String, ByVal astrSearchColumn As String, ByVal astrKey As String, ByRef astrValue As String)
            For i As Integer = 0 To m_Rows.Count - 1
                If GetItemString(i, astrSearchColumn) = astrKey Then
                    astrValue = GetItemString(i, astrColumn)
                    Return
                End If
            Next
        End Sub

        Friend Function Lookup(ByVal astrKey As String) As String
            Dim lValue As String = String.Empty
            GetRefString("Entry", "Key", astrKey, lValue)
            Return lValue
        End Function
    End Class

    ''' <summary>The main table (_MAINTABLE) with the device's general entries.</summary>
    Public Class CTrovisMainTable
        Inherits CTrovisTable

        Public Sub New()
        End Sub

        Public Function Open(ByVal aDatabase As CTrovisModelDatabase) As Boolean
            Return TryOpen(aDatabase, "_MAINTABLE")
        End Function

        ''' <summary>The icon table the main table's ICONLIST entry names, if there is one.</summary>
        Public Function GetIconTable(ByVal aDatabase As CTrovisModelDatabase) As CTrovisIconTable
            Dim lRows As List(Of Dictionary(Of String, String)) = aDatabase.FindRows(Lookup("ICONLIST"))
            If lRows Is Nothing Then Return Nothing
            Return New CTrovisIconTable(lRows)
        End Function
    End Class

    Public Class CTrovisIconTable
        Inherits CTrovisTable

        Friend Sub New(ByVal aRows As List(Of Dictionary(Of String, String)))
            MyBase.New(aRows)
        End Sub

        Public Function GetID(ByVal anRow As Integer) As Object
            Return GetItemString(anRow, "ID")
        End Function

        Public Function GetName(ByVal anRow As Integer) As String
            Return GetItemString(anRow, "Name")
        End Function
    End Class

    Public Class CTrovisVersionTable
        Inherits CTrovisTable

        Friend Sub New(ByVal aRows As List(Of Dictionary(Of String, String)))
            MyBase.New(aRows)
        End Sub

        Public Sub GetVersionString(ByVal astrColumn As String, ByRef astrValue As String)
            If RowCount > 0 Then astrValue = GetItemString(0, astrColumn)
        End Sub
    End Class

    Public Class CTrovisParameterTable
        ''' <summary>The length in a STRING class such as "STRING32"; 0 when there is none.</summary>
        Public Shared Function ParseStringPrecision(ByVal astrClass As String) As Integer
            Dim lLength As Integer
            If astrClass IsNot Nothing AndAlso astrClass.StartsWith("STRING") AndAlso Integer.TryParse(astrClass.Substring(6), lLength) Then Return lLength
            Return 0
        End Function
    End Class

End Namespace
