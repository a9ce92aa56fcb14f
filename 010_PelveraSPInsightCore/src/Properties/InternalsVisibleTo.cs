// The tests reach the XML importer (internal) the way the agent callback does.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("SPInsight.Tests")]
