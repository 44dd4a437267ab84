using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("CalraVia.GUIDirector.Tests")]
