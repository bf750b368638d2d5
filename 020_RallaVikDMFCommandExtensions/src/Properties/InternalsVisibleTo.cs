// The tests read the new-library configuration through the command's own (internal) check.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DMF.Tests")]
