/*
 * Two-state switch with Off as 0 and On as 1.
 */
namespace Logging 
{
    enum ToggleState : int
    {
        Off = 0,
        On = 1
    }
}
