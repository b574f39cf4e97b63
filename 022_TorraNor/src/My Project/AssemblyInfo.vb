' The program's tests call its modules.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Melroro.TorraNor.Tests")>
