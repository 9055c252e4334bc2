' Stand-in for the SAP Business One DI API (SAPbobsCOM), with the members the add-on calls: a company
' on the SQLite database that the connection string names.
Namespace SAPbobsCOM
    Public Enum BoObjectTypes
        BoRecordset
        oBusinessPartners
        oQuotations
    End Enum

    Public Class Company
        Private ReadOnly mConnection As Mono.Data.Sqlite.SqliteConnection
        Private mLastError As String = ""

        Friend Sub New(ByVal pConnectionString As String)
            mConnection = New Mono.Data.Sqlite.SqliteConnection(pConnectionString)
            mConnection.Open()
        End Sub

        Public Function GetBusinessObject(ByVal Object_Type As BoObjectTypes) As Object
            ' Only these three object types exist in this stub, picked by their enum position,
            ' whereas the real DI API creates many other business object types.
            Return {New Recordset(Me), New BusinessPartners(Me), New Documents(Me)}(Object_Type)
        End Function

        Public Function GetLastErrorDescription() As String
            Return mLastError
        End Function

        Friend Function Fail(ByVal pError As String) As Integer
            mLastError = pError
            Return -1
        End Function

        Friend Function Query(ByVal pSql As String, ParamArray pValues() As Object) As DataTable
            Using oCommand As New Mono.Data.Sqlite.SqliteCommand(pSql, mConnection)
                For i As Integer = 0 To pValues.Length - 1
                    oCommand.Parameters.AddWithValue("@p" & i, pValues(i))
                Next
                Dim oTable As New DataTable
                oTable.Load(oCommand.ExecuteReader())
                Return oTable
            End Using
        End Function
    End Class

    Public Class Recordset
        Protected ReadOnly mCompany As Company
        Friend Table As New DataTable

        Friend Sub New(ByVal pCompany As Company)
            mCompany = pCompany
        End Sub

        Public Sub DoQuery(ByVal QueryStr As String)
            Table = mCompany.Query(QueryStr)
        End Sub

        Public ReadOnly Property EoF As Boolean
            Get
                Return Table.Rows.Count = 0
            End Get
        End Property

        Public Function Fields() As Fields
            Return New Fields With {.Recordset = Me}
        End Function
    End Class

    Public Class Fields
        Friend Recordset As Recordset

        Public Function Item(ByVal Index As Object) As Field
            Return New Field With {.Recordset = Recordset, .Column = Recordset.Table.Columns(Index)}
        End Function
    End Class

    ''' <summary>A column of the first row: at EoF its value reads empty.</summary>
    Public Class Field
        Friend Recordset As Recordset
        Friend Column As DataColumn

        Public Property Value As Object
            Get
                Return If(Recordset.EoF, "", Recordset.Table.Rows(0)(Column))
            End Get
            Set(ByVal pValue As Object)
                Recordset.Table.Rows(0)(Column) = pValue
            End Set
        End Property
    End Class

    ''' <summary>A business object: the row of its table read by key, with its user fields.</summary>
    Public MustInherit Class BusinessObject
        Inherits Recordset
        Private ReadOnly mTable, mKey As String

        Friend Sub New(ByVal pCompany As Company, ByVal pTable As String, ByVal pKey As String)
            MyBase.New(pCompany)
            mTable = pTable
            mKey = pKey
        End Sub

        Public Function GetByKey(ByVal Key As Object) As Boolean
            Table = mCompany.Query("SELECT * FROM " & mTable & " WHERE " & mKey & " = @p0", Key)
            Return Not EoF
        End Function

        Public ReadOnly Property UserFields As Recordset
            Get
                Return Me
            End Get
        End Property

        Protected Function Write(ByVal pColumn As String, ByVal pValue As Object) As Integer
            Try
                mCompany.Query("UPDATE " & mTable & " SET " & pColumn & " = @p0 WHERE " & mKey & " = @p1", pValue, Table.Rows(0)(mKey))
                Return 0
            Catch ex As Exception
                Return mCompany.Fail(ex.Message)
            End Try
        End Function
    End Class

    Public Class BusinessPartners
        Inherits BusinessObject

        Friend Sub New(ByVal pCompany As Company)
            MyBase.New(pCompany, "OCRD", "CardCode")
        End Sub

        ''' <summary>
        ''' Only the U_ columns are written back here, each by its own UPDATE, and any failure gives
        ''' -1. The real Update saves the changed standard fields as well and returns the DI error
        ''' code.
        ''' </summary>
        Public Function Update() As Integer
            For Each oColumn As DataColumn In Table.Columns
                If oColumn.ColumnName.StartsWith("U_") AndAlso Write(oColumn.ColumnName, Fields.Item(oColumn.ColumnName).Value) <> 0 Then Return -1
            Next
            Return 0
        End Function
    End Class

    Public Class Documents
        Inherits BusinessObject

        Friend Sub New(ByVal pCompany As Company)
            MyBase.New(pCompany, "OQUT", "DocEntry")
        End Sub

        Public Function Close() As Integer
            If EoF OrElse Fields.Item("DocStatus").Value = "C" Then Return mCompany.Fail("The document is not open")
            Return Write("DocStatus", "C")
        End Function
    End Class
End Namespace
