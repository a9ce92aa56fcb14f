' Lets the tests (tests/SPInsight.VbTests) reach the wizard's Friend views and its My application.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SPInsight.VbTests")>
