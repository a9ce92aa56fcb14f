/*
 * Declares the collector contract: one parameterless call returning a bool.
 */
namespace DataCollection
{
   internal interface ICollector
    {
        bool CollectData();
   }
}
