Imports System.Web
Imports TorriTra.IXNOTRO.Core
Imports TorriTra.IXNOTRO.Core.Contacts

Public Class AffiliateTests

    <Fact>
    Public Sub AffiliatesAreKeptAndReferralsRecordedAndReported()
        ' The affiliate is saved, updated and loaded again, so the asserts below check that the
        ' address and the web site URL survive the round trip. The GUID in the name keeps runs
        ' apart.
        Dim a As New Affiliate
        a.DisplayName = "Affiliate " & Guid.NewGuid.ToString("N")
        a.Address.City = "Springfield"
        a.CommissionAmount = 5D
        a.ReferralDays = 30
        Assert.True(ContactServices.Affiliates.CreateNew(a) > 0)
        a.WebSiteURL = "http://affiliate.example.com/"
        Assert.True(ContactServices.Affiliates.Update(a))
        Dim loaded As Affiliate = ContactServices.Affiliates.GetAffiliate(a.ID)
        Assert.Equal("Springfield", loaded.Address.City)
        Assert.Equal(a.WebSiteURL, loaded.WebSiteURL)
        Assert.Single(ContactServices.Affiliates.ToDataTable().Select("ID = " & a.ID))

        ' Referral queries take a time window. Starting it a minute back brackets both referrals
        ' recorded inside the request below.
        Dim before As Date = Date.Now.AddMinutes(-1)
        Using scope As New WebRequestScope()
            ' The user cookie name is set to IXUser, so the referrer cookie checked below is that
            ' name with Referrer appended.
            HttpContext.Current.Application("AffiliateConflictResolution") = "1"
            HttpContext.Current.Application("UserCookieName") = "IXUser"
            ' A fresh request carries no referral yet, so the current affiliate ID is 0.
            Assert.Equal(0, ContactServices.Affiliates.GetCurrentAffiliateID())
            ContactServices.Affiliates.RecordReferral(a.ID)
            Assert.Equal(a.ID, ContactServices.Affiliates.GetCurrentAffiliateID())
            Assert.Equal(CStr(a.ID), HttpContext.Current.Response.Cookies("IXUserReferrer").Value)
            ' An established affiliate keeps the visitor; the newcomer's visit is logged under it.
            ContactServices.Affiliates.RecordReferral(a.ID + 100000)
            Assert.Equal(a.ID, ContactServices.Affiliates.GetCurrentAffiliateID())
        End Using
        ' The window from before to a minute ahead holds two referral rows for the affiliate, and
        ' a window from two days back to one day back holds none.
        Assert.Equal(2, ContactServices.Affiliates.GetReferrals(a.ID, before, Date.Now.AddMinutes(1)).Rows.Count)
        Assert.Equal(0, ContactServices.Affiliates.GetReferrals(a.ID, before.AddDays(-2), before.AddDays(-1)).Rows.Count)
        ' The default link is a fixed page address with the affiliate ID as its id query value.
        Assert.Equal("http://127.0.0.1:8080/Affiliate.aspx?id=" & a.ID, ContactServices.Affiliates.GetDefaultLink(a.ID))

        Assert.True(ContactServices.Affiliates.Delete(a.ID))
        ' After Delete, GetAffiliate returns Nothing instead of an empty affiliate.
        Assert.Null(ContactServices.Affiliates.GetAffiliate(a.ID))
    End Sub

End Class
