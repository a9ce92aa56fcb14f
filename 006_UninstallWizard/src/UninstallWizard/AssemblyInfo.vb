' Lets the tests (tests/UninstallWizard.Tests) reach the wizard's Friend views and its My application.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("UninstallWizard.Tests")>
