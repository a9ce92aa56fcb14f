namespace Pelvera.SPInsight.UserControls
{
    /// <summary>
    /// Values are explicit and not in declaration order; keep each number fixed when adding
    /// members.
    /// </summary>
    public enum ListType
    {
        Announcements = 104,
        Survey = 102,
        Links = 103,
        Contacts = 105,
        Events = 106,
        // The calendar (events) list, which TakeSnapShot saves as an Outlook list.
        OutLookCalendar = Events,
        Tasks = 107,
        DiscussionBoard = 108,
        PictureLibrary = 109,
        Issues = 1100,
        DocumentLibrary = 101,
        ExternalList = 600,
        Site = 1,
        Folder = 2,
        OSDrive = 3,
        Drive = 4,
    }
}
