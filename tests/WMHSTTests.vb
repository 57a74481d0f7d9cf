''' <summary>
''' Checks that ConvertDateToJulian reads 02/03/2024 month first as Julian day 2460344 and refuses
''' an ISO-style date with the bare Invalid Parameter message.
''' </summary>
Public Class WMHSTTests

    <Fact>
    Public Sub ConvertDateToJulian_ReadsTheDateInTheProcessLocale()
        ' .ci/run sets LANG=en_US.UTF-8, so 02/03/2024 is 3 February 2024.
        Assert.Equal(2460344, NewFacade().HST().ConvertDateToJulian("02/03/2024"))
        Dim l_oEx = Assert.Throws(Of ApplicationException)(Function() NewFacade().HST().ConvertDateToJulian("2024-02-03"))
        Assert.Equal("Invalid Parameter", l_oEx.Message)
    End Sub

End Class
