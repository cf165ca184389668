// Stand-in for the maker's Zenvitor.CommUtilities.Unlimited.Unlimited: messages from the
// "Unlimited" suite that launched the program. The suite does not exist here, so nothing raises
// the event.
using System;

namespace Zenvitor.CommUtilities.Unlimited
{
    public static class Unlimited
    {
        public static event Action<string> OnLanguageChanged = delegate { };
    }
}
