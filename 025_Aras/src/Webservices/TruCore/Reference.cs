using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;

namespace Aras.Webservices.TruCore
{
    [DesignerCategory("code")]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DebuggerStepThrough]
    public class GetAvailableSubscriptionsForUserCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAvailableSubscriptionsForUserCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public SubscriptionBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (SubscriptionBE[])results[0];
            }
        }
    }

    [DebuggerStepThrough]
    [GeneratedCode("wsdl", "2.0.50727.3038")]
    [DesignerCategory("code")]
    public class GetAllUsersForCompleteUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private object[] results;

        internal GetAllUsersForCompleteUpdateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState)
            : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public UserBE[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (UserBE[])results[0];
            }
        }
    }
}
