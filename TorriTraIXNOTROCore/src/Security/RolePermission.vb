Namespace Security
    ''' <summary>
    ''' The two login rights are 1 and 2, and the area rights step by 1000. A page checked for
    ''' DenyStoreAdministratorRedirect alone lets any signed-in user through.
    ''' </summary>
    <System.Serializable(), Xml.Serialization.XmlType(AnonymousType:=False, namespace:="http://www.torritra.com/ixnotro2004/schemas/2004/05/17/Security/RolePermission")> _
    Public Enum RolePermission
        DenyStoreAdministratorRedirect = 0
        LoginToAdmin = 1
        LoginToWebservices = 2
        AccessProductArea = 1000
        AccessPeopleArea = 2000
        AccessOrderArea = 3000
        AccessReportArea = 4000
        AccessContentArea = 5000
        AccessSettingsArea = 6000
    End Enum
End Namespace
