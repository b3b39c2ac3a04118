''' <summary>
''' The languages of the interface. The number names the language's files: PrgData\Lang[N].ini and
''' PrgData\Info[N].htm.
''' </summary>
Public Enum ApplicationLanguages
    English = 1
    Italian = 2
    Polish = 3
End Enum
