// Stand-in for the Windows COM library ADODB (ActiveX Data Objects): only the members the help viewer calls.
// It keeps the connection's string and open state; it reaches no data provider.
using System;

namespace ADODB
{
    public interface Connection
    {
        void Open(string ConnectionString, string UserID, string Password, int Options);
        void Close();
    }

    public class ConnectionClass : Connection
    {
        public string ConnectionString;
        public bool IsOpen;

        public void Open(string ConnectionString, string UserID, string Password, int Options)
        {
            if (IsOpen)
                throw new InvalidOperationException("Operation is not allowed when the object is open.");
            this.ConnectionString = ConnectionString;
            IsOpen = true;
        }

        public void Close()
        {
            if (!IsOpen)
                throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            IsOpen = false;
        }
    }
}
