''' <summary>
''' Checks CheckDestination against each destination's plan set. A complete set names its
''' destination in any order, but plans from two sets (101 with 105) or plans in no set (65, 0) give
''' False. The empty port argument is never read by CheckDestination.
''' </summary>
Public Class DestinationTests
    <Theory>
    <InlineData("WL", New Integer() {101, 97, 98, 99})>
    <InlineData("WM", New Integer() {105, 102, 103, 104})>
    <InlineData("WH", New Integer() {110, 106, 107, 108, 109})>
    <InlineData("1.2G", New Integer() {114, 111, 112, 113})>
    <InlineData("JB", New Integer() {3})>
    Public Sub PlansOfOneSetNameTheirDestination(ByVal expected As String, ByVal plans() As Integer)
        Dim strRet As String = ""
        Assert.True(CheckDestination("", plans, strRet))
        Assert.Equal(expected, strRet)
    End Sub

    <Theory>
    <InlineData(New Integer() {101, 105})>
    <InlineData(New Integer() {101, 65})>
    <InlineData(New Integer() {0})>
    Public Sub MixedOrUnknownPlansFail(ByVal plans() As Integer)
        Assert.False(CheckDestination("", plans, ""))
    End Sub
End Class
