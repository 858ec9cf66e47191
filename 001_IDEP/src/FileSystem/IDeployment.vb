Namespace FileSystem

    ''' <summary>
    ''' Mnemonics are plain strings, so a misspelt one is caught only by the implementation, never
    ''' by the compiler.
    ''' </summary>
    Public Interface IDeployment

        Function Deploy(ByVal mnemonic As String) As String
        Function Deploy(ByVal mnemonic As String, ByVal setting As String) As String
        'Generates path names for running Idep2.
        'The given mnemonic must correspond with a known path type that is
        'stored in the DeploymentTypes enumeration.
        'The Setting parameter contains a possible extra parameter for the sMnemonic.
        'Currently this is only used for generating a management filename.
        'This parameter can be omitted for all other mnemonic's.

    End Interface

End Namespace
