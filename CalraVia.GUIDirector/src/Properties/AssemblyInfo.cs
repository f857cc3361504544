using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("CalraVia.Tests")]
