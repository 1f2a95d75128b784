' Reads and writes product, production status and tag commission rows over the SQL Server
' connection held by the SqlConnectionManager base class. Each method builds SQL text by passing
' values through AsValueString into String.Format placeholders, runs it, and logs exceptions
' instead of throwing them. Write methods return True only when exactly one row changes. Lookups
' return the record through a ByRef argument, where True with Nothing means no matching row and
' False means an error. Order lookups use a separate DataAccess helper and connection string, and
' ESql supplies the timestamp format for AsValueString.
Imports System.Data
Imports System.Data.SqlClient
Imports RenleTro.Logger
Imports RenleTro.Logger.AppLogger
Imports RenleTro.Data

''' <summary>
''' The reader-based lookups call CreateCommand on the inherited mSqlConnection, and ExecuteReader
''' needs an open connection, so that connection has to be open before they run.
''' </summary>
Public Class DBManager
    Inherits RenleTro.Data.SqlConnectionManager

#Region "Fields"

#End Region

#Region "Methods"

    ' ********************************************************************************
    ' Public constructor
    ' ********************************************************************************
    Public Sub New()
        MyBase.New()

    End Sub

    ' *******************************************************************************
    ' insert a new record into the Product table
    ' *******************************************************************************
    Public Function InsertProduct(ByVal ProductRec As Globals.ProductRecord) As Boolean

        Try
            ' The INSERT has no column list, so the five values must follow the PRODUCT column
            ' order. Product ID uses the same AsValueString length and flag arguments (20, False)
            ' here as in update, delete and lookup, so every method produces matching key text.
            Dim sqlCmd As String = _
                          String.Format("INSERT INTO PRODUCT " & _
                                         "VALUES ({0},{1},{2},{3},{4})", _
                          AsValueString(ProductRec.ProductId, 20, False), _
                          AsValueString(ProductRec.Description, 50, True), _
                          AsValueString(ProductRec.GetTagPositionSetAsString(), 4, False), _
                          AsValueString(ProductRec.GRAI96CompanyPrefix), _
                          AsValueString(ProductRec.GRAI96AssetType))

            ' Zero affected rows, or more than one, both give False.
            Return (ExecuteNonQuery(sqlCmd) = 1)


        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error inserting new Product - {0}", ex.Message)
        End Try

        ' Reached only after an exception has been logged, because the Try returns on every other
        ' path.
        Return False
    End Function

    ' *******************************************************************************
    ' update an existing record in the Product table
    ' *******************************************************************************
    Public Function UpdateProduct(ByVal ProductRec As Globals.ProductRecord) As Boolean

        Try
            ' The argument list matches InsertProduct, so {0} is the product ID and sits in the
            ' WHERE clause. PRODUCT_ID itself is never changed, and an ID with no row gives 0 rows
            ' and False.
            Dim sqlCmd As String = _
                            String.Format("UPDATE PRODUCT SET " & _
                                          "DESCRIPTION = {1}, " & _
                                          "TAG_POSITIONS = {2}, " & _
                                          "GRAI_96_COMPANY_PREFIX = {3}, " & _
                                          "GRAI_96_ASSET_TYPE = {4} " & _
                                          "WHERE PRODUCT_ID = {0}", _
                          AsValueString(ProductRec.ProductId, 20, False), _
                          AsValueString(ProductRec.Description, 50, True), _
                          AsValueString(ProductRec.GetTagPositionSetAsString(), 4, False), _
                          AsValueString(ProductRec.GRAI96CompanyPrefix), _
                          AsValueString(ProductRec.GRAI96AssetType))

            Return (ExecuteNonQuery(sqlCmd) = 1)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error updating Product - {0}", ex.Message)
        End Try

        Return False

    End Function

    ' *******************************************************************************
    ' delete an existing record in the product table
    ' *******************************************************************************
    Public Function DeleteProductById(ByVal ProductId As String) As Boolean

        Try
            Dim sqlCmd As String = _
                                String.Format("DELETE FROM " & _
                                              "PRODUCT WHERE PRODUCT_ID = {0}", _
                              AsValueString(ProductId, 20, False))

            ' Deleting an ID that has no row affects 0 rows and returns False, the same result as
            ' a failed command.
            Return (ExecuteNonQuery(sqlCmd) = 1)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error deleting Product - {0}", ex.Message)
        End Try

        Return False

    End Function

    ' *******************************************************************************
    ' retrieve an existing record from the product table
    ' *******************************************************************************
    Public Function LookupProductById(ByVal ProductId As String, ByRef ProductRec As Globals.ProductRecord) As Boolean
        ' ***********************************************************************
        ' initialize as nothing found
        ' ***********************************************************************
        ProductRec = Nothing

        Try
            Dim sqlCmd As String = _
                                String.Format("SELECT * " & _
                                              "FROM PRODUCT WHERE PRODUCT_ID = {0}", _
                              AsValueString(ProductId, 20, False))

            Dim sqlCmdObj As SqlCommand = mSqlConnection.CreateCommand()
            sqlCmdObj.CommandText = sqlCmd

            ' ExecuteReader sits outside the inner Try. If it throws, the outer Catch logs the
            ' error and returns False, and there is no reader to close.
            Dim sqlReader As SqlDataReader = sqlCmdObj.ExecuteReader()
            Try
                ' Only the first row is read, which relies on PRODUCT_ID matching at most one row.
                If sqlReader.Read() Then
                    ProductRec = New Globals.ProductRecord()
                    ' The ID comes from the argument rather than the column, so the record holds
                    ' exactly the text the caller passed.
                    ProductRec.ProductId = ProductId
                    ProductRec.Description = CStr(sqlReader("DESCRIPTION"))
                    ' SetTagPositionSetFromString parses the text written by
                    ' GetTagPositionSetAsString in InsertProduct and UpdateProduct.
                    ProductRec.SetTagPositionSetFromString(CStr(sqlReader("TAG_POSITIONS")))
                    ' CULng and CUInt throw on DBNull or on values out of range. The inner Catch
                    ' logs that, and the method returns False.
                    ProductRec.GRAI96CompanyPrefix = CULng(sqlReader("GRAI_96_COMPANY_PREFIX"))
                    ProductRec.GRAI96AssetType = CUInt(sqlReader("GRAI_96_ASSET_TYPE"))
                Else
                    ProductRec = Nothing
                End If

                ' Returning inside the Try still runs the Finally, so the reader is closed before
                ' the caller continues.
                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up Product by ID - {0}", ex.Message)
            Finally
                ' A SqlConnection cannot run another command while a reader on it is open, unless
                ' multiple active result sets are enabled, so the reader is closed on every path.
                sqlReader.Close()
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up Product by ID - {0}", ex.Message)
        End Try

        Return False
    End Function

    ' *******************************************************************************
    ' retrieve an entire records from the product table
    ' *******************************************************************************
    Public Function GetProductList(ByRef ProductList As List(Of Globals.ProductRecord)) As Boolean
        ' ***********************************************************************
        ' initialize as empty
        ' ***********************************************************************
        ProductList = New List(Of Globals.ProductRecord)

        ' The list exists before the query, so the caller always gets a list and never Nothing.
        ' After an error the rows read so far stay in it and the method returns False.
        Try
            Dim sqlCmd As String = _
                                String.Format("SELECT * " & _
                                              "FROM PRODUCT ORDER BY PRODUCT_ID")

            Dim sqlCmdObj As SqlCommand = mSqlConnection.CreateCommand()
            sqlCmdObj.CommandText = sqlCmd

            Dim sqlReader As SqlDataReader = sqlCmdObj.ExecuteReader()
            Try
                ' ORDER BY PRODUCT_ID puts the list in ID order, with one record per row. No rows
                ' gives an empty list and True.
                While sqlReader.Read()
                    Dim ProductRec As New Globals.ProductRecord()

                    ' Unlike LookupProductById, the ID here is read from the column because there
                    ' is no argument to copy it from.
                    ProductRec.ProductId = CStr(sqlReader("PRODUCT_ID"))
                    ProductRec.Description = CStr(sqlReader("DESCRIPTION"))
                    ProductRec.SetTagPositionSetFromString(CStr(sqlReader("TAG_POSITIONS")))
                    ProductRec.GRAI96CompanyPrefix = CULng(sqlReader("GRAI_96_COMPANY_PREFIX"))
                    ProductRec.GRAI96AssetType = CUInt(sqlReader("GRAI_96_ASSET_TYPE"))

                    ProductList.Add(ProductRec)
                End While

                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error getting Product list - {0}", ex.Message)
            Finally
                sqlReader.Close()
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error getting Product list - {0}", ex.Message)
        End Try

        Return False
    End Function

    ' *******************************************************************************
    ' insert a new record into the production_status table
    ' *******************************************************************************
    Public Function InsertProductionStatus(ByVal ProdStatusRec As Globals.ProductionStatusRecord) As Boolean

        Try
            ' A positional INSERT again: company prefix, asset type, last serial number, then the
            ' timestamp. ESql.Full formats the timestamp down to the millisecond.
            Dim sqlCmd As String = _
                          String.Format("INSERT INTO PRODUCTION_STATUS " & _
                                         "VALUES ({0},{1},{2},{3})", _
                          AsValueString(ProdStatusRec.GRAI96CompanyPrefix), _
                          AsValueString(ProdStatusRec.GRAI96AssetType), _
                          AsValueString(ProdStatusRec.LastGRAI96SerialNumber), _
                          AsValueString(ProdStatusRec.Timestamp, ESql.Full))

            Return (ExecuteNonQuery(sqlCmd) = 1)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error inserting new ProductionStatus - {0}", ex.Message)
        End Try

        Return False
    End Function

    ' *******************************************************************************
    ' update an existing record in the production_status table
    ' *******************************************************************************
    Public Function UpdateProductionStatus(ByVal ProdStatusRec As Globals.ProductionStatusRecord) As Boolean

        Try
            ' The row is keyed by company prefix plus asset type, and only the serial number and
            ' timestamp change. A key with no row updates 0 rows and returns False, just as a
            ' failed command does.
            Dim sqlCmd As String = _
                            String.Format("UPDATE PRODUCTION_STATUS SET " & _
                                         "LAST_GRAI_96_SERIAL_NUMBER = {2}, " & _
                                         "TIMESTAMP = {3} WHERE " & _
                                         "GRAI_96_COMPANY_PREFIX = {0} AND " & _
                                         "GRAI_96_ASSET_TYPE = {1}", _
                                 AsValueString(ProdStatusRec.GRAI96CompanyPrefix), _
                          AsValueString(ProdStatusRec.GRAI96AssetType), _
                          AsValueString(ProdStatusRec.LastGRAI96SerialNumber), _
                          AsValueString(ProdStatusRec.Timestamp, ESql.Full))

            Return (ExecuteNonQuery(sqlCmd) = 1)

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error updating ProductionStatus - {0}", ex.Message)
        End Try

        Return False

    End Function
    ' *******************************************************************************
    ' retrieve an existing record from the Production_Status table
    ' *******************************************************************************
    Public Function LookupProductionStatus(ByVal GRAI96CompanyPrefix As ULong, ByVal GRAI96AssetType As UInteger, ByRef ProdStatusRec As Globals.ProductionStatusRecord) As Boolean
        ' ***********************************************************************
        ' initialize as nothing found
        ' ***********************************************************************
        ProdStatusRec = Nothing

        Try
            ' The key is built from the ULong and UInteger arguments with the single-argument
            ' AsValueString, the same form used when the row is inserted.
            Dim sqlCmd As String = _
                                String.Format("SELECT * " & _
                                              "FROM PRODUCTION_STATUS WHERE " & _
                                                "GRAI_96_COMPANY_PREFIX = {0} AND " & _
                                                "GRAI_96_ASSET_TYPE = {1}", _
                              AsValueString(GRAI96CompanyPrefix), AsValueString(GRAI96AssetType))

            Dim sqlCmdObj As SqlCommand = mSqlConnection.CreateCommand()
            sqlCmdObj.CommandText = sqlCmd

            Dim sqlReader As SqlDataReader = sqlCmdObj.ExecuteReader()
            Try
                If sqlReader.Read() Then
                    ProdStatusRec = New Globals.ProductionStatusRecord()
                    ProdStatusRec.GRAI96CompanyPrefix = GRAI96CompanyPrefix
                    ProdStatusRec.GRAI96AssetType = GRAI96AssetType
                    ' Only the serial number is read. The TIMESTAMP column is not loaded, so
                    ' Timestamp keeps whatever a new ProductionStatusRecord holds.
                    ProdStatusRec.LastGRAI96SerialNumber = CULng(sqlReader("LAST_GRAI_96_SERIAL_NUMBER"))

                Else
                    ProdStatusRec = Nothing
                End If

                Return True
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up ProductionStatus by ID - {0}", ex.Message)
            Finally
                sqlReader.Close()
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up ProductionStatus by ID - {0}", ex.Message)
        End Try

        Return False
    End Function

    ' *******************************************************************************
    ' insert a new record into the tag commission table
    ' *******************************************************************************
    Public Function LogTagCommission(ByVal TagCommissionRec As Globals.TagCommissionRecord) As Boolean

        Try
            ' Appends one row for each call: the GRAI96 text (28, False), the tag quantity, the
            ' station ID (20, False) and the timestamp. Nothing here reads these rows back.
            Dim sqlCmd As String = _
                          String.Format("INSERT INTO TAG_COMMISSION_LOG " & _
                                         "VALUES ({0},{1},{2},{3})", _
                          AsValueString(TagCommissionRec.GRAI96, 28, False), _
                          AsValueString(TagCommissionRec.TagQty), _
                          AsValueString(TagCommissionRec.StationId, 20, False), _
                          AsValueString(TagCommissionRec.Timestamp, ESql.Full))

            Return (ExecuteNonQuery(sqlCmd) = 1)


        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error inserting new tag commission - {0}", ex.Message)
        End Try

        Return False
    End Function

    ' *******************************************************************************
    ' Determine if specified order number is in the system and return the relevant
    ' information specific to that order
    ' *******************************************************************************
    Public Function LookupOrderById(ByVal OrderNumber As String) As List(Of Globals.ProductRecord)

        Try


            ' This query goes through its own DataAccess object and a connection string from
            ' My.Settings, not through the inherited mSqlConnection.
            Dim da As New GardeNix.DataAccess(GardeNix.DataAccess.enumDBType.SqlServer, My.Settings.DravotraDBConnString)

            ' RTRIM on ord_no lets an order number match even when the stored column carries
            ' trailing spaces.
            Dim sqlcmd As String = String.Format("SELECT * FROM SL_PROD_VW WHERE RTRIM(ord_no) = {0}", AsValueString(OrderNumber, 8, False))

            Dim s As DataSet = da.ExecuteQuery(sqlcmd)
            Try

                ' The result is Nothing both when the view has no rows for the order and after an
                ' error. A non-empty list means at least one row matched; for example, three view
                ' rows give a list of three records.
                If s.Tables(0).Rows.Count > 0 Then

                    Dim OrderList As New List(Of Globals.ProductRecord)


                    For Each r1 As DataRow In s.Tables(0).Rows


                        Dim WellalixProductRec As New Globals.ProductRecord


                        ' Every record gets the caller's order number and only order, description
                        ' and address fields. The PRODUCT table fields stay at their defaults.
                        WellalixProductRec.ord_no = OrderNumber

                        ' CStr throws on a DBNull description, which makes the method log the
                        ' error and return Nothing. The fields below use ToString, which turns
                        ' DBNull into an empty string.
                        WellalixProductRec.desc_1 = CStr((r1.Item("desc_1")))
                        WellalixProductRec.desc_2 = CStr((r1.Item("desc_2")))
                        WellalixProductRec.Cus_no = (r1.Item("cus_no")).ToString
                        WellalixProductRec.Bill_To_Name = (r1.Item("bill_to_name")).ToString
                        WellalixProductRec.Bill_To_Addr_1 = (r1.Item("bill_to_addr_1")).ToString
                        WellalixProductRec.Bill_To_Addr_2 = (r1.Item("Bill_to_addr_2")).ToString
                        WellalixProductRec.Bill_to_addr_3 = (r1.Item("Bill_to_addr_3")).ToString
                        WellalixProductRec.Bill_to_country = (r1.Item("Bill_to_country")).ToString
                        WellalixProductRec.Ship_to_name = (r1.Item("Ship_to_name")).ToString
                        WellalixProductRec.Ship_to_addr_1 = (r1.Item("Ship_to_addr_1")).ToString
                        WellalixProductRec.Ship_to_addr_2 = (r1.Item("Ship_to_addr_2")).ToString
                        WellalixProductRec.Ship_to_addr_3 = (r1.Item("Ship_to_addr_3")).ToString
                        WellalixProductRec.Ship_to_Country = (r1.Item("Ship_to_Country")).ToString
                        OrderList.Add(WellalixProductRec)
                    Next
                    Return OrderList

                End If

                Return Nothing

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up Product by ID - {0}", ex.Message)
            Finally
                ' This only drops the local DataSet reference; da itself is not closed here.
                If s IsNot Nothing Then
                    s = Nothing
                End If
            End Try

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Log_Error, _
                             "Error lookup up Product by ID - {0}", ex.Message)
        End Try

        Return Nothing
    End Function


#End Region
End Class

''' <summary>
''' Date formats for SqlConnectionManager.AsValueString.
''' </summary>
Public NotInheritable Class ESql
    ''' <summary>Date and time to the millisecond.</summary>
    Public Const Full As String = RenleTro.Data.SqlConnectionManager.FULL_DATETIME_FORMAT
End Class
