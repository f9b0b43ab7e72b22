''' <summary>
''' Base of the controllers that prepare a code insertion before it is made, such as
''' FragmentInsertionController, which binds a fragment's variable markers. Execute may throw
''' OperationCanceledException to stop the insertion.
''' </summary>
Friend MustInherit Class InsertionController

    Friend MustOverride Sub Execute()

End Class
