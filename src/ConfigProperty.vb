' Reads and writes per-key configuration values in ProgramPropertyValue against the property
' definitions in ProgramProperty, and keeps PermissionItem rows and ComputerName pay-type lists in
' step with them. UpdateDynamicPropInfo calls DynamicPropData to list the non-deleted definitions
' for a key type, reads each value from posted form fields, and inserts or updates one
' ProgramPropertyValue row per property. When KeyID is 1 it then works out again which
' PermissionItem rows are marked deleted. DynamicPropInfo returns the definitions joined with any
' values stored for one key. ApplyPayTypeToShop removes a pay type ID from each non-deleted
' ComputerName's comma-delimited list and appends it to rows whose ProductLevelID was selected.
Imports Microsoft.VisualBasic
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions
Imports MySql.Data.MySqlClient


Public Class ConfigProperty

    ''' <summary>
    ''' Shared by all methods for List queries and sqlExecute statements, always on the connection
    ''' the caller passes in.
    ''' </summary>
    Dim objDB As New CDBUtil
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText

    ''' <summary>
    ''' Action is not read here, and Request must expose a Form collection indexed by field name.
    ''' The result is always an empty string.
    ''' </summary>
    Public Function UpdateDynamicPropInfo(ByVal Action As String, ByVal KeyID As Integer, ByVal KeyTypeID As Integer, ByVal Request As Object, ByVal objCnn As MySqlConnection) As String
        Dim SqlStr, KeyName, DescriptionName, DefaultKeyValue As String
        Dim propDT As DataTable
        Dim ToDateTimeStr, FromDateTimeStr As String
        Dim DefaultDateValue As String
        Dim LedgerRecordID As Long
        Dim tmpStr, NewRecID As String
        Dim PropertyValue, PropertyTextValue As String

        PropertyValue = ""
        PropertyTextValue = ""
        Dim CheckUnit As Boolean = False

        '******** get hidden Field names *************
        Dim dataDT As DataTable = DynamicPropData(0, 0, KeyTypeID, -1, objCnn)
        Dim i As Integer
        For i = 0 To dataDT.Rows.Count - 1
            ' Field names combine the definition's keys: ProgramTypeID 2 with PropertyID 7 reads
            ' PropertyValue|2:7, and its text reads PropertyTextValue|2:7.
            KeyName = "PropertyValue|" & dataDT.Rows(i).Item("ProgramTypeID").ToString & ":" & dataDT.Rows(i).Item("PropertyID").ToString
            DescriptionName = "PropertyTextValue|" & dataDT.Rows(i).Item("ProgramTypeID").ToString & ":" & dataDT.Rows(i).Item("PropertyID").ToString
            ' Whether a row already exists for this property and key decides below between insert
            ' and update.
            propDT = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=" & dataDT.Rows(i).Item("ProgramTypeID").ToString & " AND PropertyID=" & dataDT.Rows(i).Item("PropertyID").ToString & " AND KeyID=" & KeyID.ToString, objCnn)
            ' CheckUnit stays True only when both the numeric and the text field were posted, so a
            ' property missing either field is left untouched and a form may submit just a subset.
            CheckUnit = True
            If Request.Form(KeyName) Is Nothing Then
                PropertyValue = "0"
                CheckUnit = False
            Else
                If IsNumeric(Request.Form(KeyName)) Then
                    ' Writing with the invariant culture keeps a dot decimal separator in the SQL
                    ' literal, and non-numeric input such as abc is stored as 0.
                    PropertyValue = CDbl(Request.Form(KeyName)).ToString(Globalization.CultureInfo.InvariantCulture)
                Else
                    PropertyValue = "0"
                End If
            End If

            If Request.Form(DescriptionName) Is Nothing Then
                PropertyTextValue = ""
                CheckUnit = False
            Else
                ' Quotes and backslashes are doubled so the text fits inside a single-quoted MySQL
                ' literal, so O'Neil becomes O''Neil.
                PropertyTextValue = Replace(Request.Form(DescriptionName), "'", "''")
                PropertyTextValue = Replace(PropertyTextValue, "\", "\\")
            End If
            ' ***** update ******
            If CheckUnit Then
                If propDT.Rows.Count = 0 Then
                    objDB.sqlExecute("insert into ProgramPropertyValue (ProgramTypeID,PropertyID,KeyID,PropertyValue,PropertyTextValue) values (" & dataDT.Rows(i).Item("ProgramTypeID").ToString & "," & dataDT.Rows(i).Item("PropertyID").ToString & "," & KeyID.ToString & "," & PropertyValue & ",'" & PropertyTextValue & "')", objCnn)
                Else
                    objDB.sqlExecute("update ProgramPropertyValue set PropertyValue=" & PropertyValue & ",PropertyTextValue='" & PropertyTextValue & "' where ProgramTypeID=" & dataDT.Rows(i).Item("ProgramTypeID").ToString & " AND PropertyID=" & dataDT.Rows(i).Item("PropertyID").ToString & " AND KeyID=" & KeyID.ToString, objCnn)
                End If
            End If


        Next
        ' ************ Add Exception *******************
        If KeyID = 1 Then
            If IsNumeric(Request.form("SystemTypeID")) Then
                Dim WherePermission As String = " AND PermissionItemID NOT IN (523,524,525,14)"
                If Request.Form("SystemTypeID") = 0 Then
                End If
            End If
            Dim WorkGroupDT As DataTable
            Dim tmpDT As DataTable
            Dim tmpSql As String

            ' ***** Shop owner
            tmpDT = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 and PropertyID=7 and KeyID=1", objCnn)
            If tmpDT.Rows.Count = 1 Then
                If tmpDT.Rows(0).Item("PropertyValue") = 1 Then
                    objDB.sqlExecute("update PermissionItem SET Deleted=1 WHERE PermissionItemID=14", objCnn)
                Else
                    objDB.sqlExecute("update PermissionItem SET Deleted=0 WHERE PermissionItemID=14", objCnn)
                End If
            Else
                objDB.sqlExecute("update PermissionItem SET Deleted=0 WHERE PermissionItemID=14", objCnn)
            End If
            ' ******
            WorkGroupDT = objDB.List("select * from ProgramPropertyValue where ProgramTypeID=2 AND PropertyID=4 AND KeyID=1", objCnn)
            Dim PricePerUnit, PricePerPurchaseUnit As Boolean

            PricePerUnit = False
            PricePerPurchaseUnit = False
            ' Row 0 is read without a count check, so the value for ProgramTypeID 2, PropertyID 4,
            ' key 1 must already exist. The loop above writes it only when both of its fields were
            ' posted.
            Select Case WorkGroupDT.Rows(0).Item("PropertyValue")
                Case -2
                    PricePerPurchaseUnit = True
                Case -1
                    PricePerUnit = True
                ' For any value other than -2 or -1, each flag is set if any ProductLevel uses
                ' that CalculateCostType.
                Case Else
                    tmpSql = "Select Distinct CalculateCostType From ProductLevel Where CalculateCostType IN (-2,-1) "
                    tmpDT = objDB.List(tmpSql, objCnn)
                    For i = 0 To tmpDT.Rows.Count - 1
                        Select Case tmpDT.Rows(i).Item("CalculateCostType")
                            Case -2
                                PricePerPurchaseUnit = True
                            Case -1
                                PricePerUnit = True
                        End Select
                    Next
            End Select
            ' All five items are first marked deleted, then the flags restore 524/525 and 523/530,
            ' and 1500 is never restored here. A stored value of -1, for example, leaves 523 and
            ' 530 active and 524, 525 and 1500 deleted.
            objDB.sqlExecute("update PermissionItem set Deleted=1 WHERE PermissionItemID IN (523,530,524,525,1500)", objCnn)
            If PricePerPurchaseUnit Then
                objDB.sqlExecute("update PermissionItem SET Deleted=0 WHERE PermissionItemID IN (524,525) ", objCnn)
            End If
            If PricePerUnit Then
                objDB.sqlExecute("update PermissionItem SET Deleted=0 WHERE PermissionItemID IN (523,530) ", objCnn)
            End If
        End If

        Return ""
    End Function
    '0--Query Property
    '1--Query All Property for KeyTypeID
    Public Function DynamicPropData(ByVal ProgramTypeID As Integer, ByVal PropertyID As Integer, ByVal KeyTypeID As Integer, ByVal ProgramPropArea As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SqlStr As String = ""
        Dim SqlStr1 As String = ""

        ' Each filter is added only for a positive argument, or zero or more for ProgramPropArea.
        ' Passing 0, 0, KeyTypeID, -1, as UpdateDynamicPropInfo does, returns every property of
        ' that key type.
        If ProgramTypeID > 0 Then SqlStr1 = SqlStr1 & " AND a.ProgramTypeID=" & ProgramTypeID.ToString
        If ProgramPropArea >= 0 Then SqlStr1 = SqlStr1 & " AND ProgramPropArea=" & ProgramPropArea.ToString
        If KeyTypeID > 0 Then SqlStr1 = SqlStr1 & " AND KeyTypeID=" & KeyTypeID.ToString
        If PropertyID > 0 Then SqlStr1 = SqlStr1 & " AND PropertyID=" & PropertyID.ToString
        Dim propDT As DataTable

        Dim sqlStr2 As String = ""

        sqlStr2 = "select * from ProgramProperty a where a.Deleted=0 " & SqlStr1 & " order by a.ProgramTypeID,a.PropertyID"


        propDT = objDB.List(sqlStr2, objCnn)
        Return propDT
    End Function
    '0--Query Property
    '1--Query All Property for KeyTypeID
    Public Function DynamicPropInfo(ByVal ProgramTypeID As Integer, ByVal ProgramPropArea As Integer, ByVal KeyTypeID As Integer, ByVal KeyID As Integer, ByVal objCnn As MySqlConnection) As DataTable
        Dim SqlStr As String = ""
        Dim SqlStr1 As String = ""

        If ProgramTypeID > 0 Then SqlStr1 = SqlStr1 & " AND a.ProgramTypeID=" & ProgramTypeID.ToString
        If ProgramPropArea >= 0 Then SqlStr1 = SqlStr1 & " AND ProgramPropArea=" & ProgramPropArea.ToString
        If KeyTypeID > 0 Then SqlStr1 = SqlStr1 & " AND KeyTypeID=" & KeyTypeID.ToString

        Dim propDT As DataTable

        Dim sqlStr2 As String = ""

        ' KeyID sits in the ON clause, not WHERE, so definitions with no stored value for this key
        ' still come back, with null value columns.
        sqlStr2 = "select * from ProgramProperty a left outer join ProgramPropertyValue b ON a.ProgramTypeID=b.ProgramTypeID AND a.PropertyID=b.PropertyID AND KeyID=" & KeyID.ToString & " where a.Deleted=0 " & SqlStr1 & " order by a.ProgramTypeID,a.PropertyID"

        propDT = objDB.List(sqlStr2, objCnn)
        Return propDT
    End Function
    '  Processing Assign PayType to shop 
    Public Function ApplyPayTypeToShop(ByVal ColList As Object, ByVal SelColList As Object, ByVal PayTypeID As Integer, objCnn As MySqlConnection) As String
        Dim ResultStr As String
        Dim tmpDT As DataTable
        Dim i As Integer
        Dim PayTypeAvailable, SqlStr As String

        tmpDT = objDB.List("select * from ComputerName where Deleted=0", objCnn)
        For i = 0 To tmpDT.Rows.Count - 1
            ' Lists are comma-wrapped IDs: removing pay type 5 from ,3,5, replaces ,5, with a
            ' comma, giving ,3,. Every non-deleted computer loses the pay type first, so levels
            ' that are no longer selected end up without it.
            PayTypeAvailable = Replace(tmpDT.Rows(i).Item("PayTypeAvailable"), "," & PayTypeID.ToString & ",", ",")
            objDB.sqlExecute("update ComputerName set PayTypeAvailable='" & PayTypeAvailable & "' where ComputerID=" & tmpDT.Rows(i).Item("ComputerID").ToString, objCnn)
        Next

        ' *****
        SqlStr = ""
        For i = 0 To (SelColList.Items.Count - 1)
            Dim SelID As Long
            ' Values that don't parse as whole numbers are skipped, and each valid ID is added
            ' with a leading comma.
            If Long.TryParse(CStr(SelColList.Items(i).Value), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, SelID) Then
                SqlStr += "," + SelID.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        If SqlStr <> "" Then
            ' A leading 0 turns ,4,9 into 0,4,9, a well-formed IN list.
            SqlStr = "0" & SqlStr
            tmpDT = objDB.List("select * from ComputerName where ProductLevelID IN (" & SqlStr & ")", objCnn)
            For i = 0 To tmpDT.Rows.Count - 1
                ' An empty list becomes ,5, for pay type 5. Otherwise the ID and a closing comma
                ' are appended, which relies on the stored list already ending in a comma, so ,3,
                ' plus 5 gives ,3,5,.
                If tmpDT.Rows(i).Item("PayTypeAvailable") = "" Then
                    PayTypeAvailable = "," & PayTypeID.ToString & ","
                Else
                    PayTypeAvailable = tmpDT.Rows(i).Item("PayTypeAvailable") + PayTypeID.ToString + ","
                End If
                objDB.sqlExecute("update ComputerName set PayTypeAvailable='" & PayTypeAvailable & "' where ComputerID=" & tmpDT.Rows(i).Item("ComputerID").ToString, objCnn)
            Next
        End If

        Return ResultStr
    End Function
End Class
