/*
 * Holds a job's name and state, serialized as the status file's JSON.
 */
namespace DownloadHelper
{
    class Status
    {
        public string name;
        public string state;
        public Status(string n, string s)
        {
            name = n;
            state = s;
        }
    }
}
