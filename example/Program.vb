Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

''' <summary>
''' Plays the part of the host program: opens the database, makes the module as the host does,
''' and calls two of its jobs, the alert counts and the inventory list, printing what comes back.
''' Arguments: [connection string] [staffID] [inventoryID]; the connection string may also come
''' from the POSINV_CONN environment variable.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim connStr As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("POSINV_CONN"))
        Dim staffID As Integer = If(args.Length > 1, CInt(args(1)), 1)
        Dim invID As Integer = If(args.Length > 2, CInt(args(2)), 1)
        Using conn As New MySqlConnection(connStr)
            conn.Open()
            Dim inv As New POSInventoryJALLABEXModule.POSInventoryJALLABEXModule(New CDBUtil(), conn, staffID, invID, 1)
            Console.WriteLine("Documents awaiting approval: " & inv.GetNumberAlertNotApproveDocument())
            Console.WriteLine("POs not received: " & inv.GetNumberAlertNotReceivePODocument())
            Console.WriteLine("Documents from other inventories: " & inv.GetNumberAlertDocumentFromOtherInventory())
            Dim invList As New List(Of POSInventoryJALLABEXModule.ListInventory_Data)
            Dim resultText As String = ""
            If Not inv.ListInventoryName(1, POSInventoryJALLABEXModule.Document_Data.DOCUMENTTYPE_TRANSFER, invList, resultText) Then
                Console.WriteLine("Inventory list failed: " & resultText)
                Return 1
            End If
            For Each i As POSInventoryJALLABEXModule.ListInventory_Data In invList
                Console.WriteLine("Inventory " & i.InventoryID & ": " & i.InventoryName)
            Next
        End Using
        Return 0
    End Function
End Module
