Partial Module Mdl_Tipos_Clf

End Module
