Imports System.Data.SqlTypes

''' <summary>The CommonUtilities rules that every DAL call rests on.</summary>
Public Class CommonUtilitiesTests

    ''' <summary>
    ''' Target type for ConvertToList. Its property types differ from the column types added below
    ''' (Integer to Long, String to Boolean, Double to Decimal), so mapping has to convert each
    ''' value, not just copy it.
    ''' </summary>
    Public Class Row
        Public Property ItemID As Long
        Public Property Name As String
        Public Property IsActive As Boolean
        Public Property Amount As Decimal
        Public Property Created As DateTime
    End Class

    <Fact>
    Public Sub ConvertToList_MapsColumnsByNameWithoutCase_ConvertsTypes_AndLeavesDBNullAtDefault()
        Dim dt As New DataTable()
        dt.Columns.Add("itemid", GetType(Integer))
        dt.Columns.Add("NAME", GetType(String))
        dt.Columns.Add("IsActive", GetType(String))
        dt.Columns.Add("Amount", GetType(Double))
        dt.Columns.Add("Created", GetType(DateTime))
        ' This column matches no property of Row, so ConvertToList has to skip it without
        ' throwing.
        dt.Columns.Add("NotAProperty", GetType(String))
        ' The column names differ in case from the properties ("itemid", "NAME"), so matching
        ' ignores case. IsActive holds the text "1", which has to read as True.
        dt.Rows.Add(7, "first", "1", 2.5, New DateTime(2026, 1, 2), "x")
        ' Every mapped column here is DBNull except IsActive, so the assertions below show each
        ' property keeps its type's default: 0, Nothing and DateTime.MinValue.
        dt.Rows.Add(DBNull.Value, DBNull.Value, "false", DBNull.Value, DBNull.Value, DBNull.Value)

        Dim list = ConnectionHelper.ConvertToList(Of Row)(dt)

        Assert.Equal(2, list.Count)
        Assert.Equal(7L, list(0).ItemID)
        Assert.Equal("first", list(0).Name)
        Assert.True(list(0).IsActive)
        Assert.Equal(2.5D, list(0).Amount)
        Assert.Equal(New DateTime(2026, 1, 2), list(0).Created)
        Assert.Equal(0L, list(1).ItemID)
        Assert.Null(list(1).Name)
        Assert.False(list(1).IsActive)
        Assert.Equal(DateTime.MinValue, list(1).Created)
    End Sub

    <Fact>
    Public Sub ConfigHandler_ReadsTheSetting_OrGivesTheDefaultWhenTheKeyIsMissing()
        Assert.Equal("1", ConfigHandler.GetConfigValue("PropertyID", "7"))
        Assert.Equal(1, ConfigHandler.GetConfigValue(Of Integer)("PropertyID", 7))
        Assert.Equal("fallback", ConfigHandler.GetConfigValue("NoSuchKey", "fallback"))
        Assert.Equal(-4, ConfigHandler.GetConfigValue(Of Integer)("NoSuchKey", -4))
    End Sub

    <Fact>
    Public Sub DBHelper_SendsUnsetValuesAsDBNull()
        ' Both zero and a negative number count as unset and go as DBNull. A positive value comes
        ' back as the number.
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlInt(0))
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlInt(-1))
        Assert.Equal(12, DBHelper.CheckSqlInt(12L))
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlBigInt(0L))
        Assert.Equal(5000000000L, DBHelper.CheckSqlBigInt(5000000000L))
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlString(""))
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlString(Nothing))
        Assert.Equal("a", DBHelper.CheckSqlString("a"))
        ' DateTime.MinValue is the unset date, so it goes as DBNull.
        Assert.Equal(DBNull.Value, DBHelper.CheckSqlDateTime(DateTime.MinValue))
        Assert.Equal(New DateTime(2026, 3, 4), DBHelper.CheckSqlDateTime(New DateTime(2026, 3, 4)))
        ' The day before SqlDateTime.MinValue is rejected while SqlDateTime.MinValue itself is
        ' accepted, so the lower bound is inclusive.
        Assert.False(DBHelper.IsValidSqlDateTime(New DateTime(1752, 12, 31)))
        Assert.True(DBHelper.IsValidSqlDateTime(SqlDateTime.MinValue.Value))
        ' In VB, Nothing for a DateTime is DateTime.MinValue, and that counts as empty.
        Assert.True(DBHelper.IsEmptyDotNetDateTime(Nothing))
        Assert.False(DBHelper.IsEmptyDotNetDateTime(Now))
    End Sub

    <Fact>
    Public Sub RemoveDoubleWhack_CollapsesBackslashes_KeepsUncPrefix_AndTurnsUrlsToForwardSlashes()
        Assert.Equal("C:\img\a.jpg", UtilsHandler.RemoveDoubleWhack("C:\\img\\\a.jpg"))
        ' A leading pair of backslashes is kept as the UNC prefix, while later doubled ones shrink
        ' to one.
        Assert.Equal("\\srv\img.jpg", UtilsHandler.RemoveDoubleWhack("\\srv\\img.jpg"))
        ' Once the text carries an http scheme, every backslash, single or doubled, becomes one
        ' forward slash.
        Assert.Equal("http://host/img/a.jpg", UtilsHandler.RemoveDoubleWhack("http://host\\img\a.jpg"))
    End Sub

End Class
