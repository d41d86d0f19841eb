''' <summary>
''' How a user's password is checked (USERS.authorization, USERGROUP.authorization): NO by the
''' MD5 hash held in the administrator dataset, LDAP by a bind against the LDAP server.
''' </summary>
Public Enum USERAUTHORIZATION As Integer
    NO = 0
    LDAP = 1
End Enum
