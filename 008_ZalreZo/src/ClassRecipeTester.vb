''' <summary>
''' The tester a recipe keeps in ClassRecipe.m_RecipeTester. Nothing reads or calls a member of
''' it, so it holds none.
''' </summary>
Public Class ClassRecipeTester
End Class
