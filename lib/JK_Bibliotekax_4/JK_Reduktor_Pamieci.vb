Namespace JK_Bibliotekax_4

    ''' <summary>Frees memory after large jobs.</summary>
    Public Module JK_Reduktor_Pamieci

        ''' <summary>Collects the garbage, runs the finalizers and collects what they released.</summary>
        Public Sub JK_Redukuj_Pamiec()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End Sub

    End Module

End Namespace
