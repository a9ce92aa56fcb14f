/*
 * Five task codes, numbered 0 to 4 by position rather than by name.
 */
namespace Pelvera.SPInsight
{
    public enum TaskType
    {
        T101,
        T301,
        T106,
        T107,
        T108
    }
}
