''' <summary>
''' Bit flags for the ways of registering; All combines the four, giving 15.
''' </summary>
Friend Enum RegistrationMethod
    None = 0
    RegistrationServices = 1
    RegistrationFile = 2
    RegistrationEntry = 4
    CommandLin = 8
    All = RegistrationServices Or RegistrationFile Or RegistrationEntry Or CommandLin
End Enum
