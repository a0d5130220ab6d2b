' Declares Izd_Type, whose eight values are numbered 0 to 7 in order; the piketage region is
' empty.
Imports obmevel.psm_knl.psm_Kernel

Namespace psm_Kernel


    Public Enum Izd_Type
        TRUBA
        OTVOD
        PEREHOD
        NER_SOED
        MUFTA
        KRAN
        ZADVIJKA
        TROYNIK
    End Enum

#Region "piketage"

#End Region


End Namespace
