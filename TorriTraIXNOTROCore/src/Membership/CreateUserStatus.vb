' User creation outcomes: Success is 0, and failures take 1 to 5.
Namespace Membership
    <System.Serializable()> _
     Public Enum CreateUserStatus
        Success = 0
        UserNotFound = 1
        InvalidPassword = 2
        DuplicateUsername = 3
        UserRejected = 4
        UpdateFailed = 5
    End Enum
End Namespace
