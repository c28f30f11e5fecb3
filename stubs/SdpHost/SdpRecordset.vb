' Stand-in for the host database's recordset: one table file, UTF-8, tab-separated, the first
' line holding the field names and the first field the key. Open selects rows, Fields reads and
' writes the current row, and Update writes the whole table back.
Imports System.Text.RegularExpressions

Public Class SdpRecordset
    Private m_sFile As String
    Private m_aNames As New List(Of String)
    Private m_aRows As New List(Of String())
    Private m_aSelected As New List(Of String())
    Private m_iPos As Integer
    Public isOpen As Boolean

    Public Sub New(sFile As String)
        m_sFile = sFile
    End Sub

    ''' <summary>
    ''' Selects the rows whose key is sFind or, for "Find( A ="x" AND "B C" ="y" / ="z" )", the
    ''' rows that meet every condition. "" selects nothing, ready for AddNew.
    ''' </summary>
    Public Sub Open(sFind As String)
        Dim aLines() As String = IO.File.ReadAllLines(m_sFile, Text.Encoding.UTF8)
        m_aNames = New List(Of String)(aLines(0).Split(vbTab))
        m_aRows.Clear()
        For i As Integer = 1 To aLines.Length - 1
            If aLines(i) = "" Then Continue For
            Dim aRow(m_aNames.Count - 1) As String
            Dim aCells() As String = aLines(i).Split(vbTab)
            For j As Integer = 0 To aRow.Length - 1
                aRow(j) = If(j < aCells.Length, aCells(j), "")
            Next
            m_aRows.Add(aRow)
        Next
        Dim aConditions As New List(Of KeyValuePair(Of Integer, List(Of String)))
        If sFind.StartsWith("Find(") Then
            For Each sCondition As String In sFind.Substring(5, sFind.LastIndexOf(")") - 5).Split(New String() {" AND "}, StringSplitOptions.None)
                Dim m As Match = Regex.Match(sCondition, "^\s*""?(?<f>[^""=]+?)""?\s*=")
                Dim aValues As New List(Of String)
                For Each v As Match In Regex.Matches(sCondition, "=""(?<v>[^""]*)""")
                    aValues.Add(v.Groups("v").Value)
                Next
                aConditions.Add(New KeyValuePair(Of Integer, List(Of String))(Index(m.Groups("f").Value), aValues))
            Next
        Else
            aConditions.Add(New KeyValuePair(Of Integer, List(Of String))(0, New List(Of String) From {sFind}))
        End If
        m_aSelected = m_aRows.FindAll(Function(aRow) aConditions.TrueForAll(Function(c) c.Value.Contains(aRow(c.Key))))
        m_iPos = 0
        isOpen = True
    End Sub

    Public Sub Close()
        isOpen = False
    End Sub

    Public Sub MoveFirst()
        m_iPos = 0
    End Sub

    Public Sub MoveNext()
        m_iPos += 1
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return m_iPos >= m_aSelected.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return m_aSelected.Count
        End Get
    End Property

    ''' <summary>
    ''' Appends an empty row to the table and makes it the current one.
    ''' </summary>
    Public Sub AddNew()
        Dim aRow(m_aNames.Count - 1) As String
        For j As Integer = 0 To aRow.Length - 1
            aRow(j) = ""
        Next
        m_aRows.Add(aRow)
        m_aSelected.Add(aRow)
        m_iPos = m_aSelected.Count - 1
    End Sub

    Public ReadOnly Property Fields As SdpRecordset
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Item(sName As String) As SdpField
        Get
            Return New SdpField(m_aSelected(m_iPos), Index(sName))
        End Get
    End Property

    Public Sub Update()
        Dim aLines As New List(Of String) From {String.Join(vbTab, m_aNames)}
        For Each aRow As String() In m_aRows
            aLines.Add(String.Join(vbTab, aRow))
        Next
        IO.File.WriteAllLines(m_sFile, aLines, New Text.UTF8Encoding(False))
    End Sub

    Private Function Index(sName As String) As Integer
        Dim i As Integer = m_aNames.IndexOf(sName)
        If i < 0 Then Throw New ArgumentException("Champ inconnu : " & sName)
        Return i
    End Function
End Class

Public Class SdpField
    Private m_aRow() As String
    Private m_iIndex As Integer

    Public Sub New(aRow() As String, iIndex As Integer)
        m_aRow = aRow
        m_iIndex = iIndex
    End Sub

    Public Property Value As String
        Get
            Return m_aRow(m_iIndex)
        End Get
        Set(sValue As String)
            m_aRow(m_iIndex) = sValue
        End Set
    End Property
End Class
