using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("SDC.Tests")]
