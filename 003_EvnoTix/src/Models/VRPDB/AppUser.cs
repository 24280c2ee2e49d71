namespace EvnoTix.Models.VRPDB
{
    public class AppUser
    {
        int _appId;
        string _appName;
        string _userCode;
        string _sessionId;
        string _lastActivity;
        int _inactivityMinutes;

        public int AppID { 
            get
            {
                return _appId;
            } 
            set
            {
                _appId = value;
            } 
        }

        public string AppName
        {
            get
            {
                return _appName;
            }
            set
            {
                _appName = value;
            }
        }

        public string UserCode
        {
            get
            {
                return _userCode;
            }
            set
            {
                _userCode = value;
            }
        }

        public string SessionId
        {
            get
            {
                return _sessionId;
            }
            set
            {
                _sessionId = value;
            }
        }

        public string LastActivity
        {
            get
            {
                return _lastActivity;
            }
            set
            {
                _lastActivity = value;
            }
        }
		
		public string AppNameLink
        {
            get
            {
                return _appName.Replace(" ", "");
            }
        }
		
		public int InactivityMinutes
        {
            get
            {
				return _inactivityMinutes;
            }
            set
            {
                _inactivityMinutes = value;
            }
        }
    }
}
