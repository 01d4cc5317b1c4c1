Imports Newtonsoft.Json.Linq

''' <summary>The service's start-up jobs behind the licence check, with NorleTra Anywhere and Cloudant.</summary>
<Collection("BehindLicence")>
Public Class SiteStartTests
    Private ReadOnly _site As BehindLicence

    Public Sub New(site As BehindLicence)
        _site = site
    End Sub

    ''' <summary>S2: the service logs in to NorleTra Anywhere and goes on only while it approves Cloudant.</summary>
    <Fact>
    Public Sub AnywhereApprovesCloudantWithUseCloudant1()
        _site.NewService()
        _site.LogIn()
        Assert.True(CBool(_site.Invoke("AskIAForCloudant")))
        _site.SetAnywhere("use_cloudant", 0)
        Assert.False(CBool(_site.Invoke("AskIAForCloudant")))
    End Sub
End Class
