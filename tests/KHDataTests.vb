Imports EvlavelData
Imports Xunit

Public Class KHDataTests
    ' btnGo_Click reads ConnectionIsOpen and KHErrorCode after its "select 1"; a server that can't be
    ' reached must set the error instead of throwing, and the template query must throw for ProcessTemplates.
    <Fact>
    Public Sub UnreachableServerSetsTheErrorWithoutThrowing()
        Using oKHData As New KHData
            oKHData.ExecuteStatement("select 1", True)

            Assert.False(oKHData.ConnectionIsOpen)
            Assert.NotEqual(0, oKHData.KHErrorCode)
            Assert.False(String.IsNullOrEmpty(oKHData.KHError))
            Assert.ThrowsAny(Of Exception)(Function() oKHData.FillDataSetFromStatementWithoutTransaction("select 1", True))
        End Using
    End Sub
End Class
