' The part's Friend dialogs and settings are tested through their own members.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Mivolor.Tests.VB")>
