' Runs ConfigProperty against the MariaDB database named by DYNAMICPROPERTY_DB, rebuilt from
' src/DynamicProperty.sql before each test. All tests are in this one class so that they never
' run in parallel on the shared database.
Public Class ConfigPropertyTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for every test, so each test gets its own connection and
    ''' freshly rebuilt tables, and Dispose closes that connection.
    ''' </summary>
    Private ReadOnly objCnn As MySqlConnection
    Private ReadOnly objConfig As New ConfigProperty

    Public Sub New()
        Dim CnnStr As String = Environment.GetEnvironmentVariable("DYNAMICPROPERTY_DB")
        If String.IsNullOrEmpty(CnnStr) Then CnnStr = "Server=localhost;Database=dynamicproperty;User ID=dynamicproperty;Password=dynamicproperty"
        objCnn = New MySqlConnection(CnnStr)
        objCnn.Open()
        ' The drop must come before the script runs so that tables and rows left by an earlier
        ' test are gone.
        Exec("drop table if exists ProgramProperty, ProgramPropertyValue, PermissionItem, ProductLevel, ComputerName")
        Exec(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "DynamicProperty.sql")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Close()
    End Sub

    Private Function Exec(ByVal SqlStr As String, ByVal ParamArray Values() As Object) As Object
        Dim objCmd As New MySqlCommand(SqlStr, objCnn)
        For i As Integer = 0 To Values.Length - 1
            objCmd.Parameters.AddWithValue("@p" & i, Values(i))
        Next
        ' ExecuteScalar returns the first column of the first row, which lets the same helper
        ' serve inserts and the group_concat queries.
        Return objCmd.ExecuteScalar()
    End Function

    Private Sub AddProperty(ByVal ProgramTypeID As Integer, ByVal PropertyID As Integer, ByVal KeyTypeID As Integer, Optional ByVal ProgramPropArea As Integer = 0, Optional ByVal Deleted As Integer = 0)
        ' ProgramPropArea and Deleted default to 0, so a plain definition is in area 0 and not
        ' deleted.
        Exec("insert into ProgramProperty (ProgramTypeID,PropertyID,KeyTypeID,ProgramPropArea,Deleted) values (@p0,@p1,@p2,@p3,@p4)", ProgramTypeID, PropertyID, KeyTypeID, ProgramPropArea, Deleted)
    End Sub

    Private Sub AddValue(ByVal ProgramTypeID As Integer, ByVal PropertyID As Integer, ByVal KeyID As Integer, ByVal PropertyValue As Double, ByVal PropertyTextValue As String)
        Exec("insert into ProgramPropertyValue (ProgramTypeID,PropertyID,KeyID,PropertyValue,PropertyTextValue) values (@p0,@p1,@p2,@p3,@p4)", ProgramTypeID, PropertyID, KeyID, PropertyValue, PropertyTextValue)
    End Sub

    Private Sub AddItems(ByVal Deleted As Integer)
        ' The Deleted value given is the starting state of all six items, so an assertion shows
        ' which items the call changed.
        For Each ItemID As Integer In {14, 523, 524, 525, 530, 1500}
            Exec("insert into PermissionItem (PermissionItemID,Deleted) values (@p0,@p1)", ItemID, Deleted)
        Next
    End Sub

    Private Sub AddTerminal(ByVal ComputerID As Integer, ByVal ProductLevelID As Integer, ByVal PayTypeAvailable As String, Optional ByVal Deleted As Integer = 0)
        Exec("insert into ComputerName (ComputerID,ProductLevelID,PayTypeAvailable,Deleted) values (@p0,@p1,@p2,@p3)", ComputerID, ProductLevelID, PayTypeAvailable, Deleted)
    End Sub

    ' "ProgramTypeID:PropertyID=PropertyValue|PropertyTextValue;..." for one key.
    Private Function Stored(ByVal KeyID As Integer) As String
        ' group_concat gives NULL when the key has no rows, and DBNull.ToString gives an empty
        ' string; value 1.5 with text first under 1:1 reads as 1:1=1.5|first.
        Return Exec("select group_concat(concat(ProgramTypeID,':',PropertyID,'=',PropertyValue,'|',PropertyTextValue) order by ProgramTypeID,PropertyID separator ';') from ProgramPropertyValue where KeyID=@p0", KeyID).ToString
    End Function

    Private Function HiddenItems() As String
        ' Only the hidden items (Deleted=1) are listed, in ascending ID order, joined by commas.
        Return Exec("select group_concat(PermissionItemID order by PermissionItemID) from PermissionItem where Deleted=1").ToString
    End Function

    Private Function PayTypes() As String
        ' Entries are joined by spaces because pay type lists already contain commas; two
        ' terminals read as 1=,7,3, 2=,3, for example.
        Return Exec("select group_concat(concat(ComputerID,'=',PayTypeAvailable) order by ComputerID separator ' ') from ComputerName").ToString
    End Function

    Private Shared Function Keys(ByVal propDT As DataTable) As String
        Return String.Join(",", propDT.Rows.Cast(Of DataRow).Select(Function(Row) Row("ProgramTypeID").ToString & ":" & Row("PropertyID").ToString))
    End Function

    ' A posted web form: pairs of field name and value.
    Private Shared Function Post(ByVal ParamArray Fields() As String) As Object
        Dim Form As New NameValueCollection
        ' Fields must alternate name and value, so an odd count runs Fields(i + 1) past the end.
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form.Add(Fields(i), Fields(i + 1))
        Next
        Return New With {.Form = Form}
    End Function

    ' A list box's selected items.
    Private Shared Function Selected(ByVal ParamArray Values() As String) As Object
        ' CObj makes the list a List(Of Object), the same shape as the example's selection.
        Return New With {.Items = Values.Select(Function(Value) CObj(New With {.Value = Value})).ToList()}
    End Function

    <Fact>
    Public Sub UpdateDynamicPropInfo_InsertsAndUpdatesTheKeysValues()
        AddProperty(1, 1, 3)
        AddProperty(1, 2, 3)
        AddProperty(1, 3, 4)
        AddValue(1, 2, 7, 5, "old")

        ' 1:3 is posted but has key type 4, so it is not saved for key type 3; 1:2 already has a
        ' value for key 7 and is overwritten, while 1:1 is inserted.
        Dim Result As String = objConfig.UpdateDynamicPropInfo("", 7, 3, Post(
            "PropertyValue|1:1", "1.5", "PropertyTextValue|1:1", "first",
            "PropertyValue|1:2", "-2", "PropertyTextValue|1:2", "second",
            "PropertyValue|1:3", "9", "PropertyTextValue|1:3", "other key type"), objCnn)

        Assert.Equal("", Result)
        Assert.Equal("1:1=1.5|first;1:2=-2|second", Stored(7))
    End Sub

    <Fact>
    Public Sub UpdateDynamicPropInfo_PostedFieldRules()
        AddProperty(1, 1, 3)
        AddProperty(1, 2, 3)
        AddProperty(1, 3, 3)
        AddValue(1, 1, 7, 5, "kept")
        AddValue(1, 2, 7, 6, "kept too")

        ' 1:1 lacks its text field, 1:2 its value field; 1:3 has a non-numeric value.
        objConfig.UpdateDynamicPropInfo("", 7, 3, Post(
            "PropertyValue|1:1", "8",
            "PropertyTextValue|1:2", "new",
            "PropertyValue|1:3", "abc", "PropertyTextValue|1:3", "it's C:\shop\ ""one"""), objCnn)

        ' 1:1 and 1:2 each lack one of their two fields and keep their old values; the non-numeric
        ' abc is saved as 0, and the text is stored exactly as posted.
        Assert.Equal("1:1=5|kept;1:2=6|kept too;1:3=0|it's C:\shop\ ""one""", Stored(7))
    End Sub

    <Fact>
    Public Sub UpdateDynamicPropInfo_KeyOneSetsPermissionItemsFromSettings()
        AddProperty(2, 4, 1)
        AddProperty(2, 7, 1)
        AddItems(0)

        ' Cost type -1 with shop owner 1 hides items 14, 524, 525 and 1500.
        objConfig.UpdateDynamicPropInfo("", 1, 1, Post(
            "PropertyValue|2:4", "-1", "PropertyTextValue|2:4", "",
            "PropertyValue|2:7", "1", "PropertyTextValue|2:7", ""), objCnn)
        Assert.Equal("14,524,525,1500", HiddenItems())

        objConfig.UpdateDynamicPropInfo("", 1, 1, Post(
            "PropertyValue|2:4", "-2", "PropertyTextValue|2:4", "",
            "PropertyValue|2:7", "0", "PropertyTextValue|2:7", ""), objCnn)
        ' Cost type -2 with shop owner 0 hides 523, 530 and 1500, so item 1500 is hidden after
        ' both saves.
        Assert.Equal("523,530,1500", HiddenItems())
    End Sub

    <Fact>
    Public Sub UpdateDynamicPropInfo_KeyOneTakesCostTypeFromProductLevels()
        AddProperty(2, 4, 1)
        AddItems(1)
        ' The product levels carry cost types -1, 0 and 5.
        For Each Level As Integer() In {New Integer() {1, -1}, New Integer() {2, 0}, New Integer() {3, 5}}
            Exec("insert into ProductLevel (ProductLevelID,CalculateCostType) values (@p0,@p1)", Level(0), Level(1))
        Next

        ' No shop owner row shows item 14; a cost type of 0 leaves the choice to product levels.
        objConfig.UpdateDynamicPropInfo("", 1, 1, Post("PropertyValue|2:4", "0", "PropertyTextValue|2:4", ""), objCnn)

        ' All items start hidden, so items 14, 523 and 530 are the ones the save made visible.
        Assert.Equal("524,525,1500", HiddenItems())
    End Sub

    <Fact>
    Public Sub DynamicPropData_FiltersDefinitions()
        AddProperty(1, 1, 3, 0)
        AddProperty(1, 2, 3, 1)
        AddProperty(2, 1, 3, 0)
        AddProperty(1, 3, 4, 0)
        AddProperty(1, 4, 3, 0, 1)

        ' Key type 3 with 0 in the first two arguments keeps both areas and both program types,
        ' while 1:3 (key type 4) and the deleted 1:4 drop out.
        Assert.Equal("1:1,1:2,2:1", Keys(objConfig.DynamicPropData(0, 0, 3, -1, objCnn)))
        Assert.Equal("1:1,1:3", Keys(objConfig.DynamicPropData(1, 0, 0, 0, objCnn)))
        Assert.Equal("1:2", Keys(objConfig.DynamicPropData(1, 2, 0, -1, objCnn)))
    End Sub

    <Fact>
    Public Sub DynamicPropInfo_JoinsOneKeysValues()
        AddProperty(1, 1, 3)
        AddProperty(1, 2, 3)
        AddProperty(1, 3, 4)
        AddValue(1, 1, 7, 1.5, "mine")
        AddValue(1, 2, 8, 2, "other key")

        ' Key type 3 leaves out 1:3; 1:2 has a value only for key 8, so its row comes back with
        ' DBNull.
        Dim propDT As DataTable = objConfig.DynamicPropInfo(0, -1, 3, 7, objCnn)

        Assert.Equal("1:1,1:2", Keys(propDT))
        Assert.Equal(1.5, CDbl(propDT.Rows(0)("PropertyValue")))
        Assert.Equal("mine", CStr(propDT.Rows(0)("PropertyTextValue")))
        Assert.Equal(DBNull.Value, propDT.Rows(1)("PropertyValue"))
    End Sub

    <Fact>
    Public Sub ApplyPayTypeToShop_MovesPayTypeToSelectedShops()
        ' Terminals 3 and 4 both belong to shop 3, but terminal 4 is deleted.
        AddTerminal(1, 1, ",3,7,")
        AddTerminal(2, 2, "")
        AddTerminal(3, 3, ",3,")
        AddTerminal(4, 3, ",3,", 1)

        objConfig.ApplyPayTypeToShop(Nothing, Selected("1", "2"), 3, objCnn)

        ' Shop 1's 3 is moved to the end, giving ,7,3,; the empty list becomes ,3,; unselected
        ' shop 3 loses 3 and keeps a single comma; deleted terminal 4 is left as it was.
        Assert.Equal("1=,7,3, 2=,3, 3=, 4=,3,", PayTypes())
    End Sub

    <Fact>
    Public Sub ApplyPayTypeToShop_SkipsValuesThatAreNotIntegers()
        AddTerminal(1, 2, "")
        AddTerminal(2, 3, "")

        ' abc and 2.5 select nothing, so only shop 3's terminal gets ,4, and shop 2's terminal
        ' stays empty.
        objConfig.ApplyPayTypeToShop(Nothing, Selected("abc", "2.5", "3"), 4, objCnn)

        Assert.Equal("1= 2=,4,", PayTypes())
    End Sub
End Class
