''' <summary>
''' Holds a constant notice saying that an NF-e issued in homologation has no fiscal value.
''' </summary>
Friend Module DranolixVariables
    Public Const StringNfeEmitidaEmHomologacao As String = "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL"
End Module
