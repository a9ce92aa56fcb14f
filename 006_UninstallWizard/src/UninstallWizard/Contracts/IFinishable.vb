' Contract through which a view asks its wizard to finish.
Namespace UninstallWizard.Contracts
Friend Interface IFinishable
    Sub Finish()
End Interface
End Namespace
