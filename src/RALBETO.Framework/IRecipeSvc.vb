Namespace Core
    ''' <summary>
    ''' Recipe files, recipe slots and user settings. Recipes travel as Object, since the framework
    ''' does not know the business Recipe class.
    ''' </summary>
    Public Interface IRecipeSvc
        ''' <summary>
        ''' Both events carry no arguments, so a handler must read the changed settings or recipe
        ''' back through this interface.
        ''' </summary>
        Event SettingsChanged()
        Event RecipeLoaded()

        Function GetRecipe(fileName As String, fileLocation As String) As Object
        Sub SaveRecipe(recipeToSave As Object, fileName As String, fileLocation As String)
        Function GetActiveRecipeName() As String
        Sub UpdateActiveRecipeName(newName As String)
        ''' <summary>
        ''' Mold recipes are addressed by slot index, while the USB and disk variants below take the
        ''' recipe's current name.
        ''' </summary>
        Sub UpdateRecipeNameOnMold(index As Integer, newName As String)
        Sub UpdateRecipeNameOnUsb(recipeName As String, newName As String, Optional deleteOriginal As Boolean = True, Optional directoryToRenameFrom As String = "")
        Sub UpdateRecipeNameOnDisk(recipeName As String, newName As String, Optional deleteOriginal As Boolean = True)
        ''' <summary>
        ''' ZoneStep.Velocity passes "HasDecimal" here and uses the returned Object directly as an
        ''' If condition, so that setting must convert to Boolean.
        ''' </summary>
        Function GetUserSetting(settingName As String) As Object
        Sub SetUserSetting(settingName As String, settingValue As Object)
        Function GetRecipeNamesFromMold() As IEnumerable(Of FileExplorerItem)
        Function GetRecipeNamesFromUsb() As IEnumerable(Of FileExplorerItem)
        Function GetRecipeNamesFromDisk() As IEnumerable(Of FileExplorerItem)
        Function GetRecipesFromMedia(recipesPath As String, Optional includeDirectories As Boolean = False) As IEnumerable(Of FileExplorerItem)
        ''' <summary>
        ''' Deletion follows the same split as renaming: the mold by index, USB and disk by name.
        ''' </summary>
        Sub DeleteRecipeFromMold(recipeIndex As Integer)
        Sub DeleteRecipeFromUsb(recipeName As String, Optional directoryToDeleteFrom As String = "")
        Sub DeleteRecipeFromDisk(recipeName As String)
        ReadOnly Property RecipeNameMaximumLength As Integer
    End Interface
End Namespace
