Imports TELRETOR

Public Class ConnectTests

    <Fact>
    Public Sub ConnectReadsTheChosenFileAndAfterClearDataReachesAnother()
        Using world As New World
            Assert.True(world.Connect())
            Assert.Equal("Practice", MYOBAPI._companyFile.Name)
            Assert.Equal(2027, MYOBAPI.MYOBFinancialYear)
            ' ConnectToMYOB is expected to succeed again on its own after the test's Connect.
            Assert.True(MYOBAPI.ConnectToMYOB())

            ' Connecting to the second file must give that file's name, so the earlier file's
            ' details are not kept.
            Assert.True(world.Connect(World.SecondId))
            Assert.Equal("Second Practice", MYOBAPI._companyFile.Name)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectFailsWithNoFileABadPasswordOrNoDepositAccount()
        Using world As New World
            Assert.False(world.Connect(Guid.Empty))
            Assert.False(world.Connect(password:="wrong"))
            ' With DBOptions emptied, Connect must fail even though the file and password are the
            ' right ones, and MYOBConnected must stay False.
            World.Exec("DELETE FROM DBOptions")
            Assert.False(world.Connect())
            Assert.False(MYOBAPI.MYOBConnected)
        End Using
    End Sub

End Class
