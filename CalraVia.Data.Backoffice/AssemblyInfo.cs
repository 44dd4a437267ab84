using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("CalraVia.Data.Backoffice.Tests")]
