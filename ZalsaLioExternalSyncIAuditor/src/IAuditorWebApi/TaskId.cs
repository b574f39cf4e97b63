/*
 * Converts an "action_"-prefixed 32-character id back to the hyphenated 8-4-4-4-12 form and
 * returns any other string unchanged.
 */
namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class TaskId
    {
        private readonly string _actionId;
        public TaskId(string actionId)
        {
            _actionId = actionId;
        }

        public override string ToString()
        {
            if (!_actionId.StartsWith("action_"))
            {
                return _actionId;
            }

            var subString = _actionId.Substring("action_".Length);

            // XXXXXXXX-XXXX-XXXX-XXXX-XXXXXXXXXXXX
            return $"{subString.Substring(0, 8)}-{subString.Substring(8, 4)}-{subString.Substring(12, 4)}-{subString.Substring(16, 4)}-{subString.Substring(20)}";
        }
        

    }
}
