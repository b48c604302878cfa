Public Class ProxyTests
    Private Shared Function Names(ByVal customers As DataSet) As String
        Return String.Join(",", customers.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Last_name") & " " & r("First_name")))
    End Function

    ''' <summary>The proxy, pointed by its setting at the stand-in, asks for one dealer's showroom.</summary>
    <Fact>
    Public Sub ReturnsTheCustomersOfTheShowroomAskedFor()
        Dim proxy As New WebReference.Service1
        Assert.Equal("Jones Mary", Names(proxy.get_ObrenorData(1, 2)))
        Dim pending As IAsyncResult = proxy.Beginget_ObrenorData(1, 1, Nothing, Nothing)
        Assert.Equal("Smith John,O/Brien Ann", Names(proxy.Endget_ObrenorData(pending)))
    End Sub
End Class
