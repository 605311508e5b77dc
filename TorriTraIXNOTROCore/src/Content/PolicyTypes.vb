' Identifies stored content texts. Site pages use 1 to 9, affiliate texts use the 100s, and email
' texts are grouped by hundreds: 200 receipt, 300 update, 400 admin receipt, 500 forgot password,
' and 600 drop shipper. In the 200 to 400 groups, a last digit of 0, 1 or 2 marks the body,
' download or items part. Return form texts use 900, 910 and 920.
Namespace Content
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Content/PolicyTypes")> _
    Public Enum PolicyTypes
        Privacy = 1
        Help = 2
        Shipping = 3
        ReturnPolicy = 4
        Welcome = 5
        MyAccount = 6
        TermsAndConditions = 7
        ContactUs = 8
        CustomerService = 9
        AffiliateTerms = 100
        AffiliateIntroduction = 101
        EmailReceiptBody = 200
        EmailReceiptDownload = 201
        EmailReceiptItems = 202
        EmailUpdateBody = 300
        EmailUpdateDownload = 301
        EmailUpdateItems = 302
        EmailAdminReceiptBody = 400
        EmailAdminReceiptDownload = 401
        EmailAdminReceiptItems = 402
        EmailForgotPasswordBody = 500
        EmailDropShipperBody = 600
        EmailDropShipperItems = 601
        ReturnFormIntro = 900
        ReturnFormPolicy = 910
        ReturnFormComplete = 920
    End Enum
End Namespace
