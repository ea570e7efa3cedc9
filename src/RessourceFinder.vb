''' <summary>
''' used to get the designer pickup right for image icons or other ressource
''' </summary>
Friend Class RessourceFinder
End Class
