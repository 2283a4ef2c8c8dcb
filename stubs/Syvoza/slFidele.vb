' Stand-in for the maker's library Syvoza.slFidele: the child code-to-label lists this project reads.
Namespace slFidele

    Public Module defs
        Public FidelEnfantGenres As New Dictionary(Of Integer, String) From {{0, "Inconnu"}, {1, "Garçon"}, {2, "Fille"}}
        Public FidelEnfantParentes As New Dictionary(Of Integer, String) From {{0, "Inconnu"}, {1, "Mère"}, {2, "Père"}, {3, "Grand-parent"}, {4, "Autre"}}
    End Module

End Namespace
