''' <summary>
''' Types into the lookup page method for each list type with control txtLbDesc1 and checks the HTML
''' list it returns. Matching names come back as links that call the page's insert functions, with
''' the typed text marked in red, and punctuation such as ( is matched literally. A filter with no
''' match, or a browser that never signed in, gets a message instead.
''' </summary>
<Collection("Lab")>
Public Class LookupTests

    Private Shared Function Lookup(browser As Browser, type As String, filter As String) As String
        Return browser.Send("LoadAjax", "Type=" & type, "sFilter=" & filter, "ctrl=txtLbDesc1")
    End Function

    <Fact>
    Public Sub TypingListsTheMatchingDoctorsWithTheTextMarked()
        Dim list As String = Lookup(Browser.SignedIn(), "DOCTOR", "who")
        ' The red span holds the filter as typed, lower-case who, even though the name is Dr Who.
        Assert.Contains("<li><a href=""javascript:InsertDoctor('Dr Who','D1');"">Dr <span style='color:red'>who</span></a></li>", list)
        Assert.DoesNotContain("Dr Strange", list)
        Assert.Contains(">Dr Strange <span style='color:red'>(</span>ENT)</a>", Lookup(Browser.SignedIn(), "DOCTOR", "("))
    End Sub

    <Fact>
    Public Sub EveryTypeListsItsOwnNames()
        Dim browser As Browser = Browser.SignedIn()
        Assert.Contains("InsertLabTest('Glucose','GLU1')", Lookup(browser, "TEST", "gluc"))
        Assert.Contains("InsertInsCompany('Safe Insure','I1','CASH')", Lookup(browser, "INSURANCE", "safe"))
        Assert.Contains("InsertCustomer('Acme Corp','C1')", Lookup(browser, "CUSTOMER", "acme"))
        Assert.Contains("InsertTechnicians('Tom Tech','LT1','txtLbDesc1')", Lookup(browser, "TECHNICIAN", "tom"))
    End Sub

    <Fact>
    Public Sub NoMatchAndNoSessionAreSaid()
        Assert.Contains("No Data Found", Lookup(Browser.SignedIn(), "CUSTOMER", "zzz"))
        Assert.Contains("Session Expired", Lookup(New Browser(), "DOCTOR", "who"))
    End Sub
End Class
