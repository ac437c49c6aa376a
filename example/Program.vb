' Does a back-office page's part: opens the connection, posts a form and selects shops, and
' calls each job of ConfigProperty. The request and the shop list stand in for the page's own.
Module Program

    Dim objCnn As MySqlConnection

    Sub Main(ByVal args() As String)
        ' The connection string is taken from the first argument, then from DYNAMICPROPERTY_DB,
        ' and only if both are missing or empty from the local default on the next line.
        Dim CnnStr As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("DYNAMICPROPERTY_DB"))
        If String.IsNullOrEmpty(CnnStr) Then CnnStr = "Server=localhost;Database=dynamicproperty;User ID=dynamicproperty;Password=dynamicproperty"
        objCnn = New MySqlConnection(CnnStr)
        objCnn.Open()

        ' The tables are dropped before DynamicProperty.sql recreates them, so each run starts
        ' from empty tables; the script is read from the program's base directory and must be
        ' copied there.
        Exec("drop table if exists ProgramProperty, ProgramPropertyValue, PermissionItem, ProductLevel, ComputerName")
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "DynamicProperty.sql")))
        ' Properties 1:1 and 1:2 belong to shops (key type 3); 2:4 (cost type) and 2:7 (shop
        ' owner) are system settings (key type 1).
        For Each Prop As Integer() In {New Integer() {1, 1, 3}, New Integer() {1, 2, 3}, New Integer() {2, 4, 1}, New Integer() {2, 7, 1}}
            ' Each triple is ProgramTypeID, PropertyID and KeyTypeID, in that order.
            Exec("insert into ProgramProperty (ProgramTypeID,PropertyID,KeyTypeID) values (@p0,@p1,@p2)", Prop(0), Prop(1), Prop(2))
        Next
        ' These are the same six items the tests use; they are inserted without a Deleted value,
        ' so step 2 shows which of them the system settings hide.
        For Each ItemID As Integer In {14, 523, 524, 525, 530, 1500}
            Exec("insert into PermissionItem (PermissionItemID) values (@p0)", ItemID)
        Next
        For ShopID As Integer = 1 To 3
            ' Shop n gets cost type -n, so shop 2 has -2, and its one terminal has the same ID as
            ' the shop.
            Exec("insert into ProductLevel (ProductLevelID,CalculateCostType) values (@p0,@p1)", ShopID, -ShopID)
            ' @p0 appears twice, so ComputerID and ProductLevelID both get ShopID; every terminal
            ' starts with pay type 5, written with commas on both sides.
            Exec("insert into ComputerName (ComputerID,ProductLevelID,PayTypeAvailable) values (@p0,@p0,@p1)", ShopID, ",5,")
        Next

        Dim objConfig As New ConfigProperty
        Dim Form As New NameValueCollection
        ' Fields come in pairs named PropertyValue|ProgramTypeID:PropertyID and
        ' PropertyTextValue|ProgramTypeID:PropertyID; the texts hold a quote, double quotes and a
        ' trailing backslash, which the tests expect to be stored unchanged.
        Form("PropertyValue|1:1") = "12.5"
        Form("PropertyTextValue|1:1") = "Shop's ""main"" till"
        Form("PropertyValue|1:2") = "3"
        Form("PropertyTextValue|1:2") = "C:\receipts\"
        ' The tests show that the second argument is the key the values are saved under and the
        ' third is the key type whose properties are read from the form.
        objConfig.UpdateDynamicPropInfo("Edit", 2, 3, New With {.Form = Form}, objCnn)
        Show("1. Values saved for shop 2", "select * from ProgramPropertyValue where KeyID=2")

        Form = New NameValueCollection
        Form("PropertyValue|2:4") = "-1"
        Form("PropertyTextValue|2:4") = ""
        Form("PropertyValue|2:7") = "1"
        Form("PropertyTextValue|2:7") = ""
        ' Saving key 1 with key type 1 also resets PermissionItem.Deleted from the cost type and
        ' shop owner settings; the tests expect -1 and 1 to hide items 14, 524, 525 and 1500.
        objConfig.UpdateDynamicPropInfo("Edit", 1, 1, New With {.Form = Form}, objCnn)
        Show("2. Permission items after saving the system settings", "select * from PermissionItem")

        ' These are the arguments the tests use to get every definition with key type 3 that is
        ' not deleted.
        Show("3. Shop property definitions", objConfig.DynamicPropData(0, 0, 3, -1, objCnn))
        ' Shop properties the key has no value for still come back, with NULL value columns.
        Show("4. Shop properties with shop 2's values", objConfig.DynamicPropInfo(0, -1, 3, 2, objCnn))

        ' Each selected item exposes a string Value holding a shop ID; this is the shape
        ' ApplyPayTypeToShop reads.
        Dim SelColList = New With {.Items = New List(Of Object) From {New With {.Value = "1"}, New With {.Value = "3"}}}
        ' The tests expect the pay type to be added to the terminals of the selected shops and
        ' removed from the other shops' terminals.
        objConfig.ApplyPayTypeToShop(Nothing, SelColList, 5, objCnn)
        Show("5. Terminals after pay type 5 is assigned to shops 1 and 3", "select * from ComputerName")

        objCnn.Close()
    End Sub

    Sub Exec(ByVal SqlStr As String, ByVal ParamArray Values() As Object)
        ' Values bind in order to @p0, @p1 and so on, and one placeholder may be used more than
        ' once.
        Dim objCmd As New MySqlCommand(SqlStr, objCnn)
        For i As Integer = 0 To Values.Length - 1
            objCmd.Parameters.AddWithValue("@p" & i, Values(i))
        Next
        objCmd.ExecuteNonQuery()
    End Sub

    Sub Show(ByVal Title As String, ByVal SqlStr As String)
        Dim resultDT As New DataTable
        ' This overload runs the query on the shared connection and hands the filled table to the
        ' printing overload.
        Call New MySqlDataAdapter(SqlStr, objCnn).Fill(resultDT)
        Show(Title, resultDT)
    End Sub

    Sub Show(ByVal Title As String, ByVal resultDT As DataTable)
        Console.WriteLine(Title)
        Console.WriteLine("  " & String.Join(vbTab, resultDT.Columns.Cast(Of DataColumn).Select(Function(Col) Col.ColumnName)))
        For Each Row As DataRow In resultDT.Rows
            ' DBNull is printed as NULL so that a missing value can be told apart from empty text.
            Console.WriteLine("  " & String.Join(vbTab, Row.ItemArray.Select(Function(Value) If(IsDBNull(Value), "NULL", Value.ToString))))
        Next
    End Sub
End Module
