/*
 * Value-type pair of property name and value strings, both set by the constructor.
 */
namespace Pelvera.SPInsight.Core
{
    public struct PropertyInfo
    {
        public PropertyInfo(string propertyName, string propertyValue)
        {
            PropertyName=propertyName;
            PropertyValue=propertyValue;
        }
    public string PropertyName;

    public string PropertyValue;
}
}
