// Stand-in for the maker's background task runner (LORVAVEX.PROCNASA.BackgroundTask), which is not
// to be had: runs the work on a pool thread and raises GralCallBack on the owner window's thread,
// with step MESSAGE for each progress text, then FINISHED with the work's result, or ERROR.
using System;
using System.Threading;
using System.Windows.Forms;

namespace LORVAVEX.PROCNASA.BackgroundTask
{
    public class CLS_BackgroundStep
    {
        public string StepCustom { get; set; }
        public string StrValue { get; set; }
        public string MssgError { get; set; }
        public object Obj { get; set; }
    }

    public class CLS_BackgroundResponse : EventArgs
    {
        public CLS_BackgroundResponse(CLS_BackgroundStep response)
        {
            Response = response;
        }

        public CLS_BackgroundStep Response { get; private set; }
    }

    public class CLS_BackgroundTask
    {
        readonly Control owner;

        public CLS_BackgroundTask(Control owner)
        {
            this.owner = owner;
        }

        public event EventHandler<CLS_BackgroundResponse> GralCallBack;

        /// <summary>Runs work off the window's thread; work reports progress through its argument.</summary>
        public void Run(Func<Action<string>, object> work)
        {
            ThreadPool.QueueUserWorkItem(state =>
            {
                try
                {
                    object result = work(text => Raise(new CLS_BackgroundStep { StepCustom = "MESSAGE", StrValue = text }));
                    Raise(new CLS_BackgroundStep { StepCustom = "FINISHED", Obj = result });
                }
                catch (Exception ex)
                {
                    Raise(new CLS_BackgroundStep { StepCustom = "ERROR", MssgError = ex.Message });
                }
            });
        }

        void Raise(CLS_BackgroundStep step)
        {
            owner.BeginInvoke((Action)(() => GralCallBack?.Invoke(this, new CLS_BackgroundResponse(step))));
        }
    }
}
