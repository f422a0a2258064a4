' Stand-in for the SAF framework's connection and application (see README.md): an in-memory
' database of tables, user options, audit modes and a log, and the object factory.
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace Mellaria.SAF.SAFTypeLibNET

    Public Class SAFConnection
        Implements ISAFConnect

        Private ReadOnly mTables As New Dictionary(Of String, List(Of Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mLastIDs As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly mParent As SAFApplication

        ''' <summary>User options by "section/key".</summary>
        Public ReadOnly Property UserOptions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Audit modes by object type.</summary>
        Public ReadOnly Property AuditModes As New Dictionary(Of String, LogActionEnum)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Lines written by WriteLog.</summary>
        Public ReadOnly Property Log As New List(Of String)

        Public Sub New()
            mParent = New SAFApplication(Me)
        End Sub

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return mParent
            End Get
        End Property

        Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
            Return New SAFObjectImpl
        End Function

        Public Function GetUserOption(userID As Integer, section As String, key As String, level As Integer, defaultValue As Object) As Object Implements ISAFConnect.GetUserOption
            Dim value As Object = Nothing
            Return If(UserOptions.TryGetValue(section & "/" & key, value), value, defaultValue)
        End Function

        Public Function GetAudit(userID As Integer, objectClass As String, objectType As String, level As Integer, kind As Integer) As LogActionEnum Implements ISAFConnect.GetAudit
            Dim mode As LogActionEnum = 0
            AuditModes.TryGetValue(objectType, mode)
            Return mode
        End Function

        Public Sub WriteLog(action As LogActionEnum, objectType As String, id As Integer, text As String, detail As String, level As Integer) Implements ISAFConnect.WriteLog
            Log.Add(String.Join(vbTab, action, objectType, id, text, detail))
        End Sub

        ''' <summary>The rows of a table (names ignore case); an unknown table is empty.</summary>
        Friend Function Table(name As String) As List(Of Dictionary(Of String, Object))
            If Not mTables.ContainsKey(name) Then mTables(name) = New List(Of Dictionary(Of String, Object))
            Return mTables(name)
        End Function

        Friend Function NextID(tableName As String) As Integer
            Dim last As Integer = 0
            mLastIDs.TryGetValue(tableName, last)
            mLastIDs(tableName) = last + 1
            Return last + 1
        End Function
    End Class

    Public Class SAFApplication
        Implements ISAFApplication

        Private Shared ReadOnly Texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Code", "Code"}, {"Err_MustHaveAValue", " must have a value."}}
        Private ReadOnly mConnect As SAFConnection

        Friend Sub New(connect As SAFConnection)
            mConnect = connect
        End Sub

        ''' <summary>A SELECT gives an engine object over it; a name gives the class whose ProgId is
        ''' name_NET.name, else an engine object over its table.</summary>
        Public Function InitObject(source As String, query As String, filter As String, order As String, recordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
            Dim obj As ISAFObject
            If source.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                obj = New SAFObjectImpl With {.SAFConnect = mConnect, .Query = source}
            Else
                obj = MakeObject(source)
            End If
            If query <> "" Then obj.Query = query
            obj.Filter = filter
            obj.Order = order
            obj.Init()
            Return obj
        End Function

        Friend Function MakeObject(name As String) As ISAFObject
            Dim obj As ISAFObject = Nothing
            Try
                obj = CType(CreateObject(name & "_NET." & name), ISAFObject)
            Catch ex As Exception
            End Try
            If obj Is Nothing Then
                obj = New SAFObjectImpl With {.SAFConnect = mConnect, .Query = "SELECT * FROM " & name}
            Else
                obj.SAFConnect = mConnect
            End If
            Return obj
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFApplication.newISAFParams
            Return New SAFParams
        End Function

        Public Function Translate(text As String, fromLanguage As SAFLanguageEnum, toLanguage As SAFLanguageEnum) As String Implements ISAFApplication.Translate
            Dim result As String = Nothing
            Return If(Texts.TryGetValue(text, result), result, text)
        End Function
    End Class

End Namespace
