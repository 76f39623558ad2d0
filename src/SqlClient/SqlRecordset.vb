Imports System.Data.SqlClient

Namespace SqlClient
    ''' <summary>
    ''' A disconnected result: a copy of the first result table, plus the command text and
    ''' parameters that produced it.
    ''' </summary>
    Public Class SqlRecordset

        Public Sub New()
            pSelectCommand = ""
            pSelectParameters = Nothing
            pTable = Nothing
        End Sub

        Private pSelectParameters As SqlParameterList
        Private pSelectCommand As String
        Private pTable As DataTable

        ''' <summary>
        ''' Get the Table's Columns collection
        ''' </summary>
        Public ReadOnly Property Columns() As DataColumnCollection
            Get
                ' Requires Table to have been set. A new instance has no table, so Columns, Rows
                ' and the indexer fail on it.
                Return pTable.Columns
            End Get
        End Property


        ''' <summary>
        ''' Get a DataRow  object at specified Index or throw a ArgumentOutOfRangeException exception
        ''' </summary>
        Default Public ReadOnly Property Row(ByVal Index As Integer) As DataRow
            Get
                ' Valid indexes run from 0 to Rows.Count - 1. On an empty table every index
                ' throws.
                If Index < 0 OrElse Index > pTable.Rows.Count - 1 Then
                    Throw New ArgumentOutOfRangeException
                Else
                    Return pTable.Rows(Index)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Get the Table's Row collection
        ''' </summary>
        Public ReadOnly Property Rows() As DataRowCollection
            Get
                Return pTable.Rows
            End Get
        End Property


        ''' <summary>
        ''' Get the SELECT command's parameters
        ''' </summary>
        Public Property SelectParameters() As SqlParameterList
            Get
                Return pSelectParameters
            End Get
            Friend Set(ByVal Params As SqlParameterList)
                If Params Is Nothing Then
                    pSelectParameters = Nothing
                Else
                    ' Stores clones, so later changes to the caller's list, or clearing a
                    ' command's collection, do not alter the recorded parameters.
                    pSelectParameters = Params.Copy
                End If
            End Set
        End Property

        ''' <summary>
        ''' Get the SELECT command used to generate the recordset
        ''' </summary>
        Public Property SelectCommand() As String
            Get
                Return pSelectCommand
            End Get
            Set(ByVal Command As String)
                pSelectCommand = Command
            End Set
        End Property

        Public Property Table() As DataTable
            Get
                Return pTable
            End Get
            Friend Set(ByVal Value As DataTable)
                ' Copies the table so it survives disposal of the DataSet it came from. Passing
                ' Nothing throws.
                pTable = Value.Copy
            End Set
        End Property

    End Class
End Namespace
