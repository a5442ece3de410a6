' Stands in for the outside assembly POSMySQL (database access helper CDBUtil, format settings and the shared enums).
Imports MySql.Data.MySqlClient

Namespace POSMySQL

    ''' <summary>
    ''' VAT type of a material or document line, as stored in DocDetail.ProductTaxType and
    ''' Materials.MaterialTaxType (Document_Data.TAXTYPE_NOVAT / _EXCLUDEVAT / _INCLUDEVAT).
    ''' </summary>
    Public Enum keyMaterialVATType
        NoVAT = 0
        VATExc = 1
        VATInc = 2
    End Enum

    Namespace POSControl

        ''' <summary>
        ''' Runs the SQL text the callers build on the connection (and transaction) they pass.
        ''' Errors of the server come back as MySqlException: the callers catch them.
        ''' </summary>
        Public Class CDBUtil

            ''' <summary>Runs a SELECT and returns its rows.</summary>
            Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, Optional ByVal objTrans As MySqlTransaction = Nothing) As DataTable
                Return ListWithParameters(sql, objCnn, objTrans)
            End Function

            ''' <summary>Runs a statement that returns no rows and gives the number of rows it changed.</summary>
            Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection, Optional ByVal objTrans As MySqlTransaction = Nothing) As Integer
                Return ExecuteWithParameters(sql, objCnn, objTrans)
            End Function

            ''' <summary>
            ''' Opens a new connection to database dbName on server serverAddress. User, password,
            ''' port and the other options come from the connection string in the POSINV_CONN
            ''' environment variable; only its Server and Database are replaced.
            ''' </summary>
            Public Function EstablishConnection(ByVal serverAddress As String, ByVal dbName As String) As MySqlConnection
                Dim setting As String = Environment.GetEnvironmentVariable("POSINV_CONN")
                If String.IsNullOrEmpty(setting) Then
                    Throw New InvalidOperationException("POSINV_CONN is not set: no user, password and port for the connection to " & serverAddress & "/" & dbName)
                End If
                Dim builder As New MySqlConnectionStringBuilder(setting)
                builder.Server = serverAddress
                builder.Database = dbName
                Dim conn As New MySqlConnection(builder.ConnectionString)
                conn.Open()
                Return conn
            End Function
        End Class

        ''' <summary>Number formats for display.</summary>
        Public Class FormatClass
            ''' <summary>Material amounts: thousands separator and up to the 4 decimals the amount columns hold.</summary>
            Public MaterialQtyFormat As String = "#,##0.####"
        End Class

        Public Class GlobalEnumVariable
            ''' <summary>
            ''' Property.HeadOrBranch stores 0 for the head office and 1 for a branch; Unknown is
            ''' used when the installation has no Property row.
            ''' </summary>
            Public Enum HeadOrBranch
                Unknown = 2
            End Enum
        End Class

        Public Class POSMaterial_Data
            ''' <summary>Materials.MaterialTypeID (2 = prefinish material).</summary>
            Public Enum MaterialBomType
                Prefinish = 2
            End Enum

            ''' <summary>MaterialGroup.MaterialGroupType (1 = stock material).</summary>
            Public Enum MaterialGroupType
                Material = 1
            End Enum

            ''' <summary>Sort orders of MaterialSQL.ListMaterialFullDetail.</summary>
            Public Enum MaterialOrderBy
                GroupCode = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_CODE
                GroupName = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_NAME
                GroupID = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_ID
                MaterialCode = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_MATERIAL_CODE
                MaterialName = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_MATERIAL_NAME
                MaterialID = POSTypeClass.MaterialConstant.MATERIAL_ORDER_BY_MATERIAL_ID
            End Enum
        End Class

        ''' <summary>
        ''' Runs SQL with @name parameters (none for the callers' own SQL text). Friend: not part
        ''' of the outside assembly's surface.
        ''' </summary>
        Friend Module ParameterSQL
            Friend Function NewCommand(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal parameters() As MySqlParameter) As MySqlCommand
                Dim cmd As New MySqlCommand(sql, conn, trans)
                cmd.Parameters.AddRange(parameters)
                Return cmd
            End Function

            Friend Function ListWithParameters(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal ParamArray parameters() As MySqlParameter) As DataTable
                Dim dt As New DataTable
                Using cmd As MySqlCommand = NewCommand(sql, conn, trans, parameters)
                    Using da As New MySqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                End Using
                Return dt
            End Function

            Friend Function ExecuteWithParameters(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal ParamArray parameters() As MySqlParameter) As Integer
                Using cmd As MySqlCommand = NewCommand(sql, conn, trans, parameters)
                    Return cmd.ExecuteNonQuery()
                End Using
            End Function
        End Module

    End Namespace

End Namespace
