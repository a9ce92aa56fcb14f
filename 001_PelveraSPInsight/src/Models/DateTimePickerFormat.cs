/*
 * Four date-time picker formats with the values fixed at 0 to 3.
 */
namespace Pelvera.SPInsight.Models
{
    public enum DateTimePickerFormat
    {
        Long = 0,
        Short = 1,
        Time = 2,
        Custom = 3
    }
}
