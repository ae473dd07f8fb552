Imports System.Data.SqlClient
Imports EAI_Utils
Imports Xunit

<Collection("Database")>
Public Class DatabaseTests

    <Fact>
    Public Sub QueriesThroughEachCall()
        Sql("CREATE TABLE IF NOT EXISTS yard (code TEXT, name TEXT, lanes INTEGER)")
        Sql("INSERT INTO yard VALUES (@p0, @p1, @p2)", "AE", "O'Hare", 12)
        Dim db As New clsDBcalls
        Dim ds As DataSet = db.funReturnDataSet("SELECT code, name, lanes FROM yard WHERE code = 'AE'")
        Assert.Equal("O'Hare", ds.Tables(0).Rows(0)("name"))
        Assert.Equal(12L, ds.Tables(0).Rows(0)("lanes"))
        Assert.Equal("12", db.funReturnScalar("SELECT lanes FROM yard"))
        Assert.Equal(1, db.funRunUSP("UPDATE yard SET lanes = 13"))
    End Sub
End Class
