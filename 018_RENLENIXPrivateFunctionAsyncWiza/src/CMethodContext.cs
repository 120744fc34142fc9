/*
 * Runs a user method as a chain of numbered steps, invoking it by reflection with the step number
 * and a MethodEnvironment whose action, navigation and builtin members point back at this object.
 * Each step requests exactly one follow-up action and may choose the next step; PostMethodStep
 * then hands communication, a timer or a user pause to the wizard, or runs the next step at once.
 * The wizard resumes the flow through CommunicationResponse, TimerExpired and ButtonClicked, which
 * all re-enter MainFlow. Subflows stack on the current method data, and abort methods queued by
 * name run in turn before Retry and Finish are offered.
 */
using System;
using System.Collections;
using System.Reflection;
using RENLENIX.PrivateFunction.Core;

namespace RENLENIX.PrivateFunction.AsyncWizard
{
    public class CMethodContext : IMethodAction, IMethodNavigation, IMethodContextInt, IHCFDDBuiltin
    {
        /// <summary>
        /// Fallback class looked up by name with Type.GetType when the user class lacks the
        /// requested method or subflow. Without an assembly name, Type.GetType only searches the
        /// calling assembly and the core library, so the class must be found there.
        /// </summary>
        private const string CCOMMON_METHOD_CLASS = "RENLENIX.PrivateFunction.AsyncWizard.CHCFDDCommonMethod";
        /// <summary>
        /// Subflow names are resolved like any other subflow, first on the user class and then on
        /// the fallback class; abort_async and the send_command builtins start them.
        /// </summary>
        private const string CSUBFLOW_ACKNOWLEDGE_ABORT = "SubFlow_Acknowledge_Abort";
        private const string CSUBFLOW_AUTO_SEND_CMD48 = "SubFlow_Auto_Send_Cmd48";
        public const int CCMD48_DATALEN = 25;

        /// <summary>
        /// Marks a step slot as empty. Real steps start at 1, and a requested step of 0 cannot be
        /// told apart from no request, so PostMethodStep then falls back to the current step plus
        /// one.
        /// </summary>
        private int CUNDEFINED_STEP = 0;
        /// <summary>
        /// Function id given to StartFunction; Start and Retry use it to ask the method class for
        /// the name of the method to run.
        /// </summary>
        private int m_nFunctionId;
        /// <summary>
        /// First class searched by CreateNewDDMethod and CreateNewSubFlow, before the fallback
        /// class.
        /// </summary>
        private System.Type m_UserMethClassType;
        /// <summary>
        /// Performs communication and timers and owns the buttons; its callbacks move the flow
        /// onward.
        /// </summary>
        private IMethodWizardInt m_Wizard;
        /// <summary>
        /// Passed as an argument to every user method and subflow call; StartFunction points its
        /// action, navigation and builtin members at this object.
        /// </summary>
        private MethodEnvironment m_MethEnv;
        // Variables to store the action status of the method
        private enumActionType m_eLastAction;
        /// <summary>
        /// The action the wizard is busy with between steps; the Cancel button reads it to know
        /// what to stop.
        /// </summary>
        private enumActionType m_eCurrentAction;
        /// <summary>
        /// Action requested by the running step. SetNextActionInt allows at most one per step, and
        /// the slot is reset to actNone before and after each step.
        /// </summary>
        private enumActionType m_eNextAction;
        // Variables to store the step status of the method
        private int m_nCurrentStep;
        /// <summary>
        /// Step to execute next; PreMethodStep moves it into m_nCurrentStep.
        /// </summary>
        private int m_nNextStep;
        /// <summary>
        /// Step requested during the running step through GoStep, GoSubFlow, SetNextStep or
        /// SetNextSubFlow; it stays CUNDEFINED_STEP when none was requested.
        /// </summary>
        private int m_nOverNextStep;
        /// <summary>
        /// Subflow chosen with SetNextSubFlow; it is not pushed until PreMethodStep of the
        /// following step.
        /// </summary>
        private CSubFlowData m_NextSubFlow;
        // Variable to store the running method data
        private CHCFDDMethodData m_CurrentMethod;
        // Variables to store the abort status of the method
        private bool m_bIsAborting;
        /// <summary>
        /// Names, not instances, of the methods to run on abort, kept in insertion order and capped
        /// at 20. HandleAbort consumes the entries from the front.
        /// </summary>
        private System.Collections.ArrayList m_collAbortList;
        // Variables to store the communication action of the method
        private System.Collections.ArrayList m_CurCommParList;
        /// <summary>
        /// Parallel to m_CurCommParList: entry i is true when name i is to be written and false
        /// when it is to be read.
        /// </summary>
        private System.Collections.ArrayList m_CurCommWriteList;
        /// <summary>
        /// Number of repeats of the current communication request, compared against NumberOfRetries
        /// in CommunicationResponse.
        /// </summary>
        private int m_CurCommRetries;
        // Variables to store the timer action of the method
        private uint m_nTimer;

        /// <summary>
        /// Only the abort state is set up here; the other fields keep their defaults until
        /// StartFunction runs and the Start button is clicked.
        /// </summary>
        public CMethodContext()
        {
            m_bIsAborting = false;
            m_collAbortList = new ArrayList();
        }

        public int CurrentFunctionId => m_nFunctionId;

        /// <summary>
        /// Reads and writes go to the current method data. When no method exists yet, the getter
        /// reports 0 and the setter does nothing.
        /// </summary>
        public int NumberOfRetries
        {
            get
            {
                if (m_CurrentMethod != null)
                {
                    return m_CurrentMethod.NumberOfRetries;
                }

                return 0;
            }
            set
            {
                if (m_CurrentMethod != null)
                {
                    m_CurrentMethod.NumberOfRetries = value;
                }
            }
        }

        public bool IsAborting => m_bIsAborting;

        /// <summary>
        /// Only requests the abort: the step keeps running, and HandleAbort runs once
        /// PostMethodStep sees actAbort. It fails when an abort is already in progress or when this
        /// step already requested another action. The aborting flag is set only after the request
        /// succeeds.
        /// </summary>
        public bool Abort()
        {
            if (IsAborting)
            {
                MethodInternalError("Abort was called during running abort process!");
                return false;
            }

            if (!SetNextActionInt(enumActionType.actAbort))
            {
                return false;
            }

            m_bIsAborting = true;

            return true;
        }

        /// <summary>
        /// Checks that the method exists by building it once with step 0, then drops that instance
        /// and stores only the name; HandleAbort builds a fresh instance when this entry's turn
        /// comes. Duplicate names are not rejected, so a name added twice runs twice. The 21st
        /// entry is refused.
        /// </summary>
        public bool AddAbortMethod(string aMethodName)
        {
            CHCFDDMethodData methodData = null;

            if (m_collAbortList.Count >= 20)
            {
                MethodInternalError("It was tried to add more than 20 methods to Abort Method List!");
                return false;
            }

            if (!CreateNewDDMethod(aMethodName, 0, ref methodData))
            {
                MethodInternalError("Abort method '%{0}' cannot be found!", new[] { aMethodName });
                return false;
            }

            // Add to the Abort Methods List
            m_collAbortList.Add(aMethodName);

            return true;
        }

        /// <summary>
        /// Removes only the first matching entry. It is refused while aborting, because HandleAbort
        /// is consuming the list then.
        /// </summary>
        public bool RemoveAbortMethod(string aMethodName)
        {
            if (IsAborting)
            {
                MethodInternalError("It was tried to remove abort method '%{0}' during running abort process!", new[] { aMethodName });
                return false;
            }

            // Remove from the Abort Methods List
            for (var i = 0; i < m_collAbortList.Count; i++)
            {
                if ((string)m_collAbortList[i] == aMethodName)
                {
                    m_collAbortList.RemoveAt(i);
                    return true;
                }
            }

            MethodInternalError("Abort method '%{0}' is not in Abort Method List and cannot be removed!", new[] { aMethodName });
            return false;
        }

        /// <summary>
        /// The first read or write request in a step claims the communication action and starts
        /// empty lists. Later calls in the same step only append, so several parameters go to the
        /// wizard as one request. It fails when the step already chose another action.
        /// </summary>
        public bool AddReadParameter(string aParName)
        {
            // Set the action to communication if not done
            if (m_eNextAction != enumActionType.actCommunication)
            {
                if (!SetNextActionInt(enumActionType.actCommunication))
                {
                    return false;
                }

                m_CurCommParList = new ArrayList();
                m_CurCommWriteList = new ArrayList();
            }

            // Add the parameter name to the communcation parameter lists
            m_CurCommParList.Add(aParName);
            m_CurCommWriteList.Add(false);

            return true;
        }

        /// <summary>
        /// Same as AddReadParameter, but flags the entry as a write.
        /// </summary>
        public bool AddWriteParameter(string aParName)
        {
            // Set the action to communication if not done
            if (m_eNextAction != enumActionType.actCommunication)
            {
                if (!SetNextActionInt(enumActionType.actCommunication))
                {
                    return false;
                }

                m_CurCommParList = new ArrayList();
                m_CurCommWriteList = new ArrayList();
            }

            // Add the parameter name to the communcation parameter lists
            m_CurCommParList.Add(aParName);
            m_CurCommWriteList.Add(true);

            return true;
        }

        /// <summary>
        /// Requests a timer action. The value is stored now and given to the wizard's StartTimer
        /// only after the step returns.
        /// </summary>
        public bool SetTimer(uint aSeconds)
        {
            if (!SetNextActionInt(enumActionType.actTimer))
            {
                return false;
            }

            m_nTimer = aSeconds;

            return true;
        }

        /// <summary>
        /// Requests a pause for the user: PostMethodStep enables Next, and clicking it runs the
        /// following step.
        /// </summary>
        public bool InteractUser()
        {
            if (!SetNextActionInt(enumActionType.actUserInteraction))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Ends the running subflow, and its caller resumes at the subflow's return step. With no
        /// subflow it ends the method: an abort method then hands over to the next abort entry, and
        /// any other method shows Retry and Finish.
        /// </summary>
        public bool CompleteFlow()
        {
            if (!SetNextActionInt(enumActionType.actCompleted))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Claims the next-step action and a target step, so the target runs right after this step
        /// without waiting for the wizard. Example: during step 3, GoStep(5) makes PostMethodStep
        /// call MainFlow, which executes step 5.
        /// </summary>
        public bool GoStep(int aStep)
        {
            if (!SetNextActionInt(enumActionType.actNextStep))
            {
                return false;
            }

            if (!SetNextStepInt(aStep))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Example: called during step 4, this goes to step 5.
        /// </summary>
        public bool GoStep()
        {
            return GoStep(m_nCurrentStep + 1);
        }

        /// <summary>
        /// Unlike SetNextSubFlow, the subflow is pushed at once, while the calling step is still
        /// running, and it begins at its own step 1 after this step. If the action or the step
        /// cannot be claimed, PopSubFlow undoes the push so the stack stays as it was. When the
        /// subflow completes, the caller resumes at aReturnStep.
        /// </summary>
        public bool GoSubFlow(string aSubFlowName, object[] aArguments, int aReturnStep)
        {
            CSubFlowData subFlowData = null;

            if (!CreateNewSubFlow(aSubFlowName, aArguments, aReturnStep, ref subFlowData))
            {
                MethodInternalError("Subflow '%{0}' cannot be started!", new[] { aSubFlowName });
                return false;
            }

            if (!StartSubFlow(subFlowData))
            {
                return false;
            }

            if (!SetNextActionInt(enumActionType.actNextStep))
            {
                m_CurrentMethod.PopSubFlow();
                return false;
            }

            if (!SetNextStepInt(1))
            {
                m_CurrentMethod.PopSubFlow();
                return false;
            }

            return true;
        }

        /// <summary>
        /// The return step defaults to the step after the caller, for example 2 when called from
        /// step 1.
        /// </summary>
        public bool GoSubFlow(string aSubFlowName, object[] aArguments)
        {
            return GoSubFlow(aSubFlowName, aArguments, (m_nCurrentStep + 1));
        }

        /// <summary>
        /// Chooses the step without claiming an action, so it can be combined with a timer,
        /// communication or a user pause. Example: step 2 calls SetTimer(5) and SetNextStep(7);
        /// when the timer expires, step 7 runs instead of step 3.
        /// </summary>
        public bool SetNextStep(int aStep)
        {
            if (!SetNextStepInt(aStep))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Defers the subflow: it is only stored here, and PreMethodStep pushes it when the next
        /// step begins, which is then the subflow's step 1. No action is claimed, so the calling
        /// step must still request one. SetNextStepInt runs before m_NextSubFlow is stored, because
        /// it refuses once a subflow is pending; for the same reason a second call in the same step
        /// fails.
        /// </summary>
        public bool SetNextSubFlow(string aSubFlowName, object[] aArguments, int aReturnStep)
        {
            CSubFlowData subFlowData = null;

            if (!CreateNewSubFlow(aSubFlowName, aArguments, aReturnStep, ref subFlowData))
            {
                MethodInternalError("Subflow '%{0}' cannot be found!", new[] { aSubFlowName });
                return false;
            }

            if (!SetNextStepInt(1))
            {
                return false;
            }

            m_NextSubFlow = subFlowData;

            return true;
        }

        public bool SetNextSubFlow(string aSubFlowName, object[] aArguments)
        {
            return SetNextSubFlow(aSubFlowName, aArguments, (m_nCurrentStep + 1));
        }

        /// <summary>
        /// Looks the method up in two passes, first on m_UserMethClassType and then on the fallback
        /// class, each time on a new instance. An empty name is replaced by the name the instance
        /// gives for aFunctionId, and that name is kept for the second pass. VerifyMethod requires
        /// the signature (int step, MethodEnvironment). On failure aDDMethod keeps its previous
        /// value.
        /// </summary>
        private bool CreateNewDDMethod(string aMethodName, int aFunctionId, ref CHCFDDMethodData aDDMethod)
        {
            System.Type classType = null;
            IUserMethod classObj = null;
            System.Reflection.MethodInfo methInfo = null;
            // Step value used only for the signature check; nothing runs as step 0 here.
            var args = 0;        // createmethodargs
            var startIndex = 1;

            classType = m_UserMethClassType;

            do
            {
                if (CreateClassInstance(classType, ref classObj))
                {
                    if (aMethodName.Length == 0)
                    {
                        aMethodName = classObj.GetMethodName(aFunctionId);
                    }

                    if (VerifyMethod(classObj, aMethodName, CreateMethodArgs(args, m_MethEnv), ref methInfo))
                    {
                        break;
                    }
                }

                // Second pass switches to the fallback class. Trace: a miss in pass 1 sets
                // startIndex to 2 and loops again; a miss in pass 2 makes it 3, and the method
                // returns false.
                classType = System.Type.GetType(CCOMMON_METHOD_CLASS);

                if (++startIndex > 2)
                {
                    return false;
                }
            } while (startIndex <= 2);

            // The instance and the method info from the successful pass are kept together, so
            // every later step runs on this same instance.
            aDDMethod = new CHCFDDMethodData(classObj, methInfo);
            return true;
        }

        /// <summary>
        /// Same two-pass search as CreateNewDDMethod, but the signature check appends aArguments
        /// after the step and the environment. The subflow's extra parameters must therefore match
        /// those arguments' runtime types. Example: arguments { par_name, write } require the
        /// parameters (Int32, MethodEnvironment, String, Boolean).
        /// </summary>
        private bool CreateNewSubFlow(string aSubFlowName, object[] aArguments, int aReturnStep, ref CSubFlowData aSubFlow)
        {
            System.Type classType = null;
            IUserMethod classObj = null;
            System.Reflection.MethodInfo methInfo = null;
            var args = 0;
            var startIndex = 1;

            classType = m_UserMethClassType;

            do
            {
                 if (CreateClassInstance(classType, ref classObj) &&
                   VerifyMethod(classObj, aSubFlowName, CreateSubFlowArgs(args, m_MethEnv, aArguments), ref methInfo))
                {
                    break;
                }

                classType = System.Type.GetType(CCOMMON_METHOD_CLASS);

                if (++startIndex > 2)
                {
                    return false;
                }
            } while (startIndex <= 2);

            // The returned data carries the arguments and the return step for later calls; it is
            // not pushed here.
            aSubFlow = new CSubFlowData();
            aSubFlow.UserMethObj = classObj;
            aSubFlow.MethInfo = methInfo;
            aSubFlow.Arguments = aArguments;
            aSubFlow.ReturnStep = aReturnStep;

            return true;
        }

        /// <summary>
        /// Starts the method at step 1: the next-step slot is set to 1, so PreMethodStep promotes
        /// it to the current step.
        /// </summary>
        private void StartMethod()
        {
            // Clear all action status
            m_eLastAction = enumActionType.actNone;
            m_eCurrentAction = enumActionType.actNone;
            m_eNextAction = enumActionType.actNone;
            m_nCurrentStep = CUNDEFINED_STEP;
            m_nNextStep = 1;
            m_nOverNextStep = CUNDEFINED_STEP;

            // Do the first step
            MainFlow();
        }

        /// <summary>
        /// Refuses a subflow whose name is already anywhere on the stack, so a subflow cannot call
        /// itself, either directly or through another subflow.
        /// </summary>
        private bool StartSubFlow(CSubFlowData aSubFlow)
        {
            if (m_CurrentMethod.IsSubFlowStacked(aSubFlow.Name))
            {
                MethodInternalError("Subflow '%{0}' is called recursive!", new[] { aSubFlow.Name });
                return false;
            }

            if (!m_CurrentMethod.PushSubFlow(aSubFlow))
            {
                MethodInternalError("Subflow '%{0}' could not be pushed to Flow Stack!", new[] { aSubFlow.Name });
                return false;
            }

            return true;
        }

        /// <summary>
        /// One step cycle. PostMethodStep calls MainFlow again for next-step and completed-subflow
        /// actions, so chained steps run as nested calls until a step waits on the wizard or the
        /// method ends. A failed step shows an error and dispatches no action.
        /// </summary>
        private void MainFlow()
        {
            if (!PreMethodStep())
            {
                return;
            }

            if (!ExecuteMethodStep())
            {
                return;
            }

            PostMethodStep();
        }

        /// <summary>
        /// A pending subflow is pushed before the step counters shift, so the step about to run
        /// belongs to that subflow. Example: after step 3 ended with GoStep(), m_nNextStep is 4, so
        /// m_nCurrentStep becomes 4 and the request slots are cleared for the new step.
        /// </summary>
        private bool PreMethodStep()
        {
            // Start the new subflow if it is set
            if (m_NextSubFlow != null)
            {
                CSubFlowData subFlow = m_NextSubFlow;
                m_NextSubFlow = null;

                if (!StartSubFlow(subFlow))
                {
                    return false;
                }
            }

            // Clear next action status
            m_eLastAction = m_eCurrentAction;
            m_eCurrentAction = enumActionType.actNone;
            m_eNextAction = enumActionType.actNone;
            m_nCurrentStep = m_nNextStep;
            m_nNextStep = CUNDEFINED_STEP;
            m_nOverNextStep = CUNDEFINED_STEP;

            return true;
        }

        /// <summary>
        /// Calls the innermost active subflow if there is one, otherwise the method itself. It
        /// passes the current step and the environment, plus the stored arguments for subflows.
        /// Exceptions from user code reach this method as false through PerformMethod.
        /// </summary>
        public bool ExecuteMethodStep()
        {
            // Call user method
            if (m_CurrentMethod.IsSubFlowActive)
            {
                var activeSubFlow = m_CurrentMethod.ActiveSubFlow;

                if (!PerformMethod(activeSubFlow.UserMethObj, activeSubFlow.MethInfo, CreateSubFlowArgs(m_nCurrentStep, m_MethEnv, activeSubFlow.Arguments)))
                {
                    MethodInternalError("Execution of Subflow '%{0}' failed!", new[] { m_CurrentMethod.ActiveSubFlowName });
                    return false;
                }
            }
            else
            {
                if (!PerformMethod(m_CurrentMethod.UserMethObj, m_CurrentMethod.MethInfo, CreateMethodArgs(m_nCurrentStep, m_MethEnv)))
                {
                    MethodInternalError("Execution of method '%{0}' failed!", new[] { m_CurrentMethod.Name });
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Runs after the user code has returned, and treats a step that requested no action as an
        /// error that aborts. The requested step becomes the next step, defaulting to the current
        /// step plus one: a step 2 that only called SetTimer leads to step 3 once the timer
        /// expires. The request slots are cleared before the action runs, because the next-step and
        /// completed actions re-enter MainFlow at once.
        /// </summary>
        private bool PostMethodStep()
        {
            // Verify successfull setting of an action
            if (m_eNextAction == enumActionType.actNone)
            {
                MethodInternalError("No action was started!");
                HandleAbort();
                return false;
            }

            // Set next action and step status
            if (m_nOverNextStep == CUNDEFINED_STEP)
            {
                m_nOverNextStep = m_nCurrentStep + 1;
            }

            m_eLastAction = enumActionType.actNone;
            m_eCurrentAction = m_eNextAction;
            m_eNextAction = enumActionType.actNone;
            m_nCurrentStep = CUNDEFINED_STEP;
            m_nNextStep = m_nOverNextStep;
            m_nOverNextStep = CUNDEFINED_STEP;

            // Perform the requested action
            switch (m_eCurrentAction)
            {
                case enumActionType.actAbort:
                    HandleAbort();
                    break;
                case enumActionType.actCommunication:
                    // Each new communication action starts its retry count at zero.
                    m_CurCommRetries = 0;
                    {
                        // The wizard receives copies, so the list it holds is a separate object
                        // from m_CurCommParList, which CommunicationResponse empties as responses
                        // match.
                        var commParList = CopyArrayList(m_CurCommParList);
                        var commWriteList = CopyArrayList(m_CurCommWriteList);

                        if (!m_Wizard.CommunicationRequest(commParList, commWriteList))
                        {
                            MethodInternalError("Communication request was rejected!");
                            return false;
                        }
                    }
                    break;
                case enumActionType.actNextStep:
                    MainFlow();
                    break;
                case enumActionType.actTimer:
                    if (!m_Wizard.StartTimer(m_nTimer))
                    {
                        MethodInternalError("Timer couldn't be started!");
                        return false;
                    }
                    break;
                case enumActionType.actUserInteraction:
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtNext, true);
                    break;
                case enumActionType.actCompleted:
                    // A finished subflow returns control to its caller at the stored return step,
                    // which overrides the step computed above, and the caller continues
                    // immediately.
                    if (m_CurrentMethod.IsSubFlowActive)
                    {
                        m_nNextStep = m_CurrentMethod.ActiveSubFlow.ReturnStep;
                        m_CurrentMethod.PopSubFlow();
                        MainFlow();
                    }
                    else if (m_bIsAborting)
                    {
                        // A finished abort method: HandleAbort starts the next queued entry or,
                        // when none are left, offers Retry and Finish.
                        HandleAbort();
                    }
                    else
                    {
                        // The main method completed normally, so the wizard offers Retry and
                        // Finish.
                        RetryFinish();
                    }
                    break;
            }

            return true;
        }

        /// <summary>
        /// Enforces one action per step: a second request fails, and the error names both actions.
        /// PreMethodStep and PostMethodStep clear the slot.
        /// </summary>
        private bool SetNextActionInt(enumActionType aNextAction)
        {
            if (m_eNextAction != enumActionType.actNone)
            {
                MethodInternalError("Cannot start action '%{0}' because action '%{1}' is already started!", new[] { aNextAction.ToString(), m_eNextAction.ToString() });
                return false;
            }

            m_eNextAction = aNextAction;

            return true;
        }

        /// <summary>
        /// Enforces one step target per step. No target is accepted once a subflow is pending from
        /// SetNextSubFlow, since that already fixes the next step at 1.
        /// </summary>
        private bool SetNextStepInt(int aStep)
        {
            if (m_NextSubFlow != null)
            {
                MethodInternalError("Cannot set next step '%{0}' because next subflow '%{1}' is already set!", new[] { aStep.ToString(), m_NextSubFlow.Name });
                return false;
            }

            if (m_nOverNextStep != CUNDEFINED_STEP)
            {
                MethodInternalError("Cannot set next step '%{0}' because next step '%{1}' is already set!", new[] { aStep.ToString(), m_nOverNextStep.ToString() });
                return false;
            }

            m_nOverNextStep = aStep;

            return true;
        }

        /// <summary>
        /// Runs the abort chain one method at a time. The first queued name is removed, and a new
        /// instance replaces m_CurrentMethod, dropping the aborted method and its subflow stack.
        /// When that abort method completes, PostMethodStep calls back here for the next entry.
        /// Example: with [A, B], A runs, then B, then the list is empty and Retry and Finish
        /// appear. If an entry cannot be built, the chain stops there and the remaining entries
        /// stay queued.
        /// </summary>
        private void HandleAbort()
        {
            m_bIsAborting = true;

            // Only the Start and Retry buttons enable Cancel again.
            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtNext, false);
            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtCancel, false);

            m_MethEnv.MethodGUI.ResetGUI();
            m_MethEnv.MethodGUI.Label = m_MethEnv.MethodDataModel.GetDictionaryText("method_aborting");

            // Do the abort methods contained in the abort method list
            if (m_collAbortList.Count > 0)
            {
                var abortMethod = m_collAbortList[0];

                m_collAbortList.RemoveAt(0);

                if (CreateNewDDMethod((string)abortMethod, 0, ref m_CurrentMethod))
                {
                    StartMethod();
                    return;
                }

                MethodInternalError("Abort method '%{0}' cannot be started!", new[] { (string)abortMethod });
            }

            // Reached when the list is empty or an entry failed to build. Aborting ends before the
            // end screen is shown.
            m_bIsAborting = false;

            RetryFinish();
        }

        /// <summary>
        /// End screen shared by a normal end and a finished abort: Retry restarts the method from
        /// step 1, and Finish closes the function.
        /// </summary>
        private void RetryFinish()
        {
            m_MethEnv.MethodGUI.ResetGUI();
            m_MethEnv.MethodGUI.Label = m_MethEnv.MethodDataModel.GetDictionaryText("MethodContext_MethodFinishRetry");
            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtCancel, false);
            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtRetry, true);
            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtFinish, true);
        }

        /// <summary>
        /// Errors are only shown to the user through the GUI; each caller decides whether the flow
        /// stops.
        /// </summary>
        private void MethodInternalError(string aErrText)
        {
            m_MethEnv.MethodGUI.ErrorMessage(aErrText);
        }

        private void MethodInternalError(string aErrText, string[] aInserts)
        {
            // Placeholders are filled before display. If one is missing, the text is shown with
            // the substitutions made up to that point.
            FillPlaceholders(ref aErrText, aInserts);
            m_MethEnv.MethodGUI.ErrorMessage(aErrText);
        }

        /// <summary>
        /// Replaces %{0}, %{1} and so on, in order, with the matching insert. Example: "Subflow
        /// '%{0}' cannot be started!" with ["Init"] gives "Subflow 'Init' cannot be started!". It
        /// returns false on an empty string, or at the first insert whose placeholder is absent;
        /// earlier replacements stay in place and later ones are not made. With no inserts, a
        /// non-empty string passes unchanged.
        /// </summary>
        private bool FillPlaceholders(ref string aString, string[] aInserts)
        {
            if (aString == string.Empty)
            {
                return false;
            }

            for (var i = 0; i < aInserts.Length; i++)
            {
                var placeholder = "%{" + i + "}";

                if (aString.IndexOf(placeholder) < 0)
                {
                    return false;
                }

                aString = aString.Replace(placeholder, aInserts[i]);
            }

            return true;
        }

        /// <summary>
        /// Shallow copy: the list objects differ, but the names and flags inside are the same
        /// objects.
        /// </summary>
        private System.Collections.ArrayList CopyArrayList(System.Collections.ArrayList aSourceArrayList)
        {
            var destination = new System.Collections.ArrayList();

            for (var i = 0; i < aSourceArrayList.Count; i++)
            {
                destination.Add(aSourceArrayList[i]);
            }

            return destination;
        }

        /// <summary>
        /// Builds an instance through the public parameterless constructor. A null type, a missing
        /// constructor, a throwing constructor or a class that does not implement IUserMethod all
        /// end in the catch and return false.
        /// </summary>
        private bool CreateClassInstance(System.Type aClassType, ref IUserMethod aClassObj)
        {
            System.Reflection.ConstructorInfo constructor;

            try
            {
                constructor = aClassType.GetConstructor(new System.Type[] { });
                aClassObj = (IUserMethod)constructor.Invoke(new object[] { });

                return (aClassObj != null);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Finds the public method by name. When arguments are given, it also requires the same
        /// parameter count and, position by position, the same simple type name as each argument's
        /// runtime type. Example: a boxed int matches a parameter of Int32, but not one declared as
        /// object or long. A missing method, an ambiguous overload or a null argument throws, and
        /// the method returns false.
        /// </summary>
        private bool VerifyMethod(IUserMethod aClassObj, string aMethodName, object[] aArguments, ref System.Reflection.MethodInfo aMethInfo)
        {
            try
            {
                aMethInfo = aClassObj.GetType().GetMethod(aMethodName);

                if (aArguments == null)
                {
                    return (aMethInfo != null);
                }

                var argsInfo = aMethInfo.GetParameters();

                if (aArguments.Length != argsInfo.Length)
                {
                    return false;
                }

                for (var i = 0; i < argsInfo.Length; i++)
                {
                    if (argsInfo[i].ParameterType.Name != aArguments[i].GetType().Name)
                    {
                        return false;
                    }
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Runs user code. Its return value is discarded, and any exception becomes false, which
        /// the caller reports as a failed step.
        /// </summary>
        private bool PerformMethod(IUserMethod aClassObj, System.Reflection.MethodInfo aMethInfo, object[] aArguments)
        {
            try
            {
                aMethInfo.Invoke(aClassObj, aArguments);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Argument layout for methods: [step, environment].
        /// </summary>
        private object[] CreateMethodArgs(int aStep, MethodEnvironment aMethodEnv)
        {
            object[] methArgs = new object[2];

            methArgs[0] = aStep;
            methArgs[1] = aMethodEnv;

            return methArgs;
        }

        /// <summary>
        /// Argument layout for subflows: the step, the environment, then the stored arguments.
        /// Example: step 2 with { "PV", true } gives { 2, env, "PV", true }.
        /// </summary>
        private object[] CreateSubFlowArgs(int aStep, MethodEnvironment aMethodEnv, object[] aArguments)
        {
            object[] subArgs = new object[aArguments.Length + 2];

            subArgs[0] = aStep;
            subArgs[1] = aMethodEnv;
            aArguments.CopyTo(subArgs, 2);

            return subArgs;
        }

        /// <summary>
        /// Must run before any button is handled. It binds this context to the wizard and the GUI
        /// and checks that the function id resolves to a method, but keeps no instance; Start
        /// builds the method again before running it. A failure while filling the environment
        /// returns false before the lookup.
        /// </summary>
        public bool StartFunction(int aFunctionId, System.Type aUserMethClassType, IMethodWizardInt aWizard, IMethodGUI aMethodGUI, IMethodDataModel aMethodDataModel)
        {
            CHCFDDMethodData newMethod = null;

            try
            {
                m_nFunctionId = aFunctionId;
                m_UserMethClassType = aUserMethClassType;
                m_Wizard = aWizard;
                m_MethEnv.MethodAction = this;
                m_MethEnv.MethodNavigation = this;
                m_MethEnv.MethodGUI = aMethodGUI;
                m_MethEnv.MethodDataModel = aMethodDataModel;
                m_MethEnv.HCFDDBuiltin = this;
            }
            catch
            {
                return false;
            }

            if (!CreateNewDDMethod("", aFunctionId, ref newMethod))
            {
                MethodInternalError("User method for FunctionId '%{0}' cannot be found!", new[] { aFunctionId.ToString() });
                return false;
            }

            m_Wizard.EnableButton(enumMethodWizardButtons.mwbtStart, true);

            return true;
        }

        /// <summary>
        /// Handles the wizard's answer in three passes. First, every returned name must match a
        /// requested one, and every request must be answered. Matched names are removed from
        /// m_CurCommParList, so a name requested twice needs two answers, and any mismatch aborts.
        /// Next, each parameter's status is checked against the abort masks, using the Cmd48 masks
        /// and data for the Cmd48 parameter; a match aborts. Last, a match on the retry masks
        /// resends the request.
        /// </summary>
        public void CommunicationResponse(System.Collections.ArrayList aCommParList, System.Collections.ArrayList aCommWriteList)
        {
            bool commRetry;

            // If not in communication action, return, should not happen!
            if (m_CurCommParList == null)
            {
                // m_CurCommParList is null only before the first communication action; afterwards
                // it remains a list, possibly empty.
                return;
            }

            // Verify that all parameters names are matching
            commRetry = false;
            foreach (var commParListItem in aCommParList)
            {
                if (m_CurCommParList.Contains(commParListItem))
                {
                    m_CurCommParList.Remove(commParListItem);
                }
                else
                {
                    MethodInternalError("Responsed parameter '" + commParListItem + "' was not requested!");
                    commRetry = true;
                }
            }

            // Verify that no request is left
            foreach (var commParListItem in m_CurCommParList)
            {
                MethodInternalError("Requested parameter '" + commParListItem + "' was not responsed!");
                commRetry = true;
            }

            if (commRetry)
            {
                HandleAbort();
                return;
            }

            // Compare communcation status bytes with abort mask
            commRetry = false;
            foreach (var commParListItem in aCommParList)
            {
                if ((string)commParListItem == m_MethEnv.MethodDataModel.GetCmd48Name())
                {
                    if (m_CurrentMethod.IsMatchToCmd48AbortMasks(m_MethEnv.MethodDataModel.GetParameterStatus((string)commParListItem), m_MethEnv.MethodDataModel.GetCmd48Data()))
                    {
                        commRetry = true;
                    }
                }
                else
                {
                    if (m_CurrentMethod.IsMatchToAbortMasks(m_MethEnv.MethodDataModel.GetParameterStatus((string)commParListItem)))
                    {
                        commRetry = true;
                    }
                }
            }

            if (commRetry)
            {
                HandleAbort();
                return;
            }

            // Compare communcation status bytes with retry mask
            commRetry = false;
            foreach (var commParListItem in aCommParList)
            {
                if ((string)commParListItem == m_MethEnv.MethodDataModel.GetCmd48Name())
                {
                    if (m_CurrentMethod.IsMatchToCmd48RetryMasks(m_MethEnv.MethodDataModel.GetParameterStatus((string)commParListItem), m_MethEnv.MethodDataModel.GetCmd48Data()))
                    {
                        commRetry = true;
                    }
                }
                else
                {
                    if (m_CurrentMethod.IsMatchToRetryMasks(m_MethEnv.MethodDataModel.GetParameterStatus((string)commParListItem)))
                    {
                        commRetry = true;
                    }
                }
            }

            // If retry conditions, repeat communication up to retry count
            if (commRetry && (m_CurCommRetries < m_CurrentMethod.NumberOfRetries))
            {
                // Example with NumberOfRetries = 2: the first and second retry-mask matches resend
                // the request. The third continues as if it had succeeded, because 2 is not below
                // 2.
                m_CurCommRetries++;

                // The resend uses the lists as the wizard returned them, copied again so the
                // stored lists stay separate from the ones handed over.
                m_CurCommParList = aCommParList;
                m_CurCommWriteList = aCommWriteList;

                var commParListRepeat = CopyArrayList(m_CurCommParList);
                var commWriteListRepeat = CopyArrayList(m_CurCommWriteList);

                if (!m_Wizard.CommunicationRequest(commParListRepeat, commWriteListRepeat))
                {
                    MethodInternalError("Repeat of communication request was rejected!");
                }

                return;
            }

            // Continue with next action
            m_CurCommRetries = 0;
            // Reached on success, and also when the retries are used up while a retry condition is
            // still present.
            MainFlow();
        }

        /// <summary>
        /// The timer action has finished; the step chosen when the timer was requested runs now.
        /// </summary>
        public void TimerExpired()
        {
            // Continue with next action
            m_nTimer = 0;
            MainFlow();
        }

        /// <summary>
        /// Entry point for wizard buttons. Start and Retry both build a new method instance from
        /// the function id and run it from step 1. Next resumes after a user pause, Cancel stops
        /// pending work and aborts, and Finish closes the function.
        /// </summary>
        public void ButtonClicked(enumMethodWizardButtons aButton)
        {
            switch (aButton)
            {
                case enumMethodWizardButtons.mwbtStart:
                    // Disable Start button
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtStart, false);
                    // Enable Cancel button
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtCancel, true);

                    // A failed lookup still goes through HandleAbort, which runs any queued abort
                    // methods and then shows Retry and Finish.
                    if (!CreateNewDDMethod("", m_nFunctionId, ref m_CurrentMethod))
                    {
                        MethodInternalError("Method for FunctionId '%{0}' cannot be started!", new[] { m_nFunctionId.ToString() });
                        HandleAbort();
                        return;
                    }

                    StartMethod();
                    break;
                case enumMethodWizardButtons.mwbtNext:
                    // Disable Next button
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtNext, false);

                    MainFlow();
                    break;
                case enumMethodWizardButtons.mwbtCancel:
                    // Disable Cancel button
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtCancel, false);

                    // Wake up HART DLL
                    switch (m_eCurrentAction)
                    {
                        // Only communication and timer actions have pending wizard work to stop;
                        // for any other action, Cancel goes straight to the abort chain.
                        case enumActionType.actCommunication:
                            m_Wizard.CancelCommunication();
                            break;
                        case enumActionType.actTimer:
                            m_Wizard.StopTimer();
                            break;
                    }

                    HandleAbort();
                    break;
                case enumMethodWizardButtons.mwbtRetry:
                    // Disable Retry and Finish buttons
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtRetry, false);
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtFinish, false);
                    // Enable Cancel button
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtCancel, true);

                    // The previous run's method data, with its masks and retry count, is replaced
                    // by a new object.
                    if (!CreateNewDDMethod("", m_nFunctionId, ref m_CurrentMethod))
                    {
                        MethodInternalError("Method for FunctionId '%{0}' cannot be started!", new[] { m_nFunctionId.ToString() });
                        HandleAbort();
                        return;
                    }

                    StartMethod();
                    break;
                case enumMethodWizardButtons.mwbtFinish:
                    // Disable Retry and Finish buttons
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtRetry, false);
                    m_Wizard.EnableButton(enumMethodWizardButtons.mwbtFinish, false);

                    m_Wizard.CloseFunction();
                    break;
            }
        }

        //
        // Methods implemented for IHCFDDBuiltin
        //

        //
        // HCF Configuration Builtins
        //

        public void abort_async()
        {
            // Runs the acknowledge-abort subflow, returning to the step after the caller; the
            // result of GoSubFlow is ignored.
            GoSubFlow(CSUBFLOW_ACKNOWLEDGE_ABORT, new object[0]);
        }

        public void process_abort_async()
        {
            // Requests the abort action for the current step; the returned status is dropped.
            Abort();
        }

        public bool add_abort_method(string aMethodName)
        {
            return AddAbortMethod(aMethodName);
        }

        public bool remove_abort_method(string aMethodName)
        {
            return RemoveAbortMethod(aMethodName);
        }

        /// <summary>
        /// Walks from the end so the indexes stay valid while entries are removed.
        /// RemoveAbortMethod removes the first matching name, so duplicates still all go: [A, B, A]
        /// loses an A in each of the first two passes and B in the last. It stops at the first
        /// failure, which happens while aborting.
        /// </summary>
        public void remove_all_abort_methods()
        {
            for (var i = m_collAbortList.Count - 1; i >= 0; i--)
            {
                if (!RemoveAbortMethod((string)m_collAbortList[i]))
                {
                    return;
                }
            }
        }

        /// <summary>
        /// Sets how often CommunicationResponse may resend a request that matches a retry mask.
        /// </summary>
        public void SET_NUMBER_OF_RETRIES(int n)
        {
            m_CurrentMethod.NumberOfRetries = n;
        }

        /// <summary>
        /// The ABORT_ON, RETRY_ON and IGNORE builtins edit masks on m_CurrentMethod, which
        /// CommunicationResponse checks against each returned status. The XMTR variants edit a
        /// separate set used only for the Cmd48 parameter. Start, Retry and each abort method
        /// replace m_CurrentMethod with a new object, so these settings belong to the run that made
        /// them.
        /// </summary>
        public void ABORT_ON_ALL_COMM_STATUS()
        {
            m_CurrentMethod.CommStatusAbortMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void ABORT_ON_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.DeviceStatusAbortMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void ABORT_ON_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.SetAllResponseCodeAbortValues();
        }

        public void ABORT_ON_COMM_ERROR()
        {
            m_CurrentMethod.CommErrorAbortMask = CHCFDDMethodData.C_COMM_ERROR;
        }

        /// <summary>
        /// Adds bits. Example: mask 0x01 with comm_status 0x04 becomes 0x05.
        /// </summary>
        public void ABORT_ON_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.CommStatusAbortMask |= comm_status;
        }

        public void ABORT_ON_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.DeviceStatusAbortMask |= device_status;
        }

        public void ABORT_ON_NO_DEVICE()
        {
            m_CurrentMethod.NoDeviceAbortMask = CHCFDDMethodData.C_NO_DEVICE;
        }

        public void ABORT_ON_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.AddResponseCodeAbortValue(response_code);
        }

        public void RETRY_ON_ALL_COMM_STATUS()
        {
            m_CurrentMethod.CommStatusRetryMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void RETRY_ON_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.DeviceStatusRetryMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void RETRY_ON_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.SetAllResponseCodeRetryValues();
        }

        public void RETRY_ON_COMM_ERROR()
        {
            m_CurrentMethod.CommErrorRetryMask = CHCFDDMethodData.C_COMM_ERROR;
        }

        public void RETRY_ON_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.CommStatusRetryMask |= comm_status;
        }

        public void RETRY_ON_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.DeviceStatusRetryMask |= device_status;
        }

        public void RETRY_ON_NO_DEVICE()
        {
            m_CurrentMethod.NoDeviceRetryMask = CHCFDDMethodData.C_NO_DEVICE;
        }

        public void RETRY_ON_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.AddResponseCodeRetryValue(response_code);
        }

        /// <summary>
        /// Ignoring clears the setting from both the abort and the retry side, so the status no
        /// longer leads to either.
        /// </summary>
        public void IGNORE_ALL_COMM_STATUS()
        {
            m_CurrentMethod.CommStatusAbortMask = CHCFDDMethodData.C_NO_BITS_SET;
            m_CurrentMethod.CommStatusRetryMask = CHCFDDMethodData.C_NO_BITS_SET;
        }

        public void IGNORE_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.DeviceStatusAbortMask = CHCFDDMethodData.C_NO_BITS_SET;
            m_CurrentMethod.DeviceStatusRetryMask = CHCFDDMethodData.C_NO_BITS_SET;
        }

        public void IGNORE_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.ClearResponseCodeAbortValues();
            m_CurrentMethod.ClearResponseCodeRetryValues();
        }

        public void IGNORE_COMM_ERROR()
        {
            m_CurrentMethod.CommErrorAbortMask = CHCFDDMethodData.C_IGNORE_COMM_ERROR;
            m_CurrentMethod.CommErrorRetryMask = CHCFDDMethodData.C_IGNORE_COMM_ERROR;
        }

        /// <summary>
        /// Clears the given bits in both masks. Example: abort mask 0x30 with comm_status 0x10
        /// becomes 0x20.
        /// </summary>
        public void IGNORE_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.CommStatusAbortMask &= (byte)~comm_status;
            m_CurrentMethod.CommStatusRetryMask &= (byte)~comm_status;
        }

        public void IGNORE_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.DeviceStatusAbortMask &= (byte)~device_status;
            m_CurrentMethod.DeviceStatusRetryMask &= (byte)~device_status;
        }

        public void IGNORE_NO_DEVICE()
        {
            m_CurrentMethod.NoDeviceAbortMask = CHCFDDMethodData.C_IGNORE_NO_DEVICE;
            m_CurrentMethod.NoDeviceRetryMask = CHCFDDMethodData.C_IGNORE_NO_DEVICE;
        }

        public void IGNORE_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.RemoveResponseCodeAbortValue(response_code);
            m_CurrentMethod.RemoveResponseCodeRetryValue(response_code);
        }

        /// <summary>
        /// Same effect as the unprefixed builtin, applied to the Cmd48 masks.
        /// </summary>
        public void XMTR_ABORT_ON_ALL_COMM_STATUS()
        {
            m_CurrentMethod.Cmd48CommStatusAbortMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void XMTR_ABORT_ON_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.Cmd48DeviceStatusAbortMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void XMTR_ABORT_ON_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.Cmd48SetAllResponseCodeAbortValues();
        }

        public void XMTR_ABORT_ON_COMM_ERROR()
        {
            m_CurrentMethod.Cmd48CommErrorAbortMask = CHCFDDMethodData.C_COMM_ERROR;
        }

        public void XMTR_ABORT_ON_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.Cmd48CommStatusAbortMask |= comm_status;
        }

        public void XMTR_ABORT_ON_DATA(byte[] data)
        {
            m_CurrentMethod.Cmd48AddDataAbortValues(data);
        }

        public void XMTR_ABORT_ON_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.Cmd48DeviceStatusAbortMask |= device_status;
        }

        public void XMTR_ABORT_ON_NO_DEVICE()
        {
            m_CurrentMethod.Cmd48NoDeviceAbortMask = CHCFDDMethodData.C_NO_DEVICE;
        }

        public void XMTR_ABORT_ON_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.Cmd48AddResponseCodeAbortValue(response_code);
        }

        public void XMTR_RETRY_ON_ALL_COMM_STATUS()
        {
            m_CurrentMethod.Cmd48CommStatusRetryMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void XMTR_RETRY_ON_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.Cmd48DeviceStatusRetryMask = CHCFDDMethodData.C_ALL_BITS_SET;
        }

        public void XMTR_RETRY_ON_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.Cmd48SetAllResponseCodeRetryValues();
        }

        public void XMTR_RETRY_ON_COMM_ERROR()
        {
            m_CurrentMethod.Cmd48CommErrorRetryMask = CHCFDDMethodData.C_COMM_ERROR;
        }

        public void XMTR_RETRY_ON_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.Cmd48CommStatusRetryMask |= comm_status;
        }

        public void XMTR_RETRY_ON_DATA(byte[] data)
        {
            m_CurrentMethod.Cmd48AddDataRetryValues(data);
        }

        public void XMTR_RETRY_ON_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.Cmd48DeviceStatusRetryMask |= device_status;
        }

        public void XMTR_RETRY_ON_NO_DEVICE()
        {
            m_CurrentMethod.Cmd48NoDeviceRetryMask = CHCFDDMethodData.C_NO_DEVICE;
        }

        public void XMTR_RETRY_ON_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.Cmd48AddResponseCodeRetryValue(response_code);
        }

        public void XMTR_IGNORE_ALL_COMM_STATUS()
        {
            m_CurrentMethod.Cmd48CommStatusAbortMask = CHCFDDMethodData.C_NO_BITS_SET;
            m_CurrentMethod.Cmd48CommStatusRetryMask = CHCFDDMethodData.C_NO_BITS_SET;
        }

        public void XMTR_IGNORE_ALL_DEVICE_STATUS()
        {
            m_CurrentMethod.Cmd48DeviceStatusAbortMask = CHCFDDMethodData.C_NO_BITS_SET;
            m_CurrentMethod.Cmd48DeviceStatusRetryMask = CHCFDDMethodData.C_NO_BITS_SET;
        }

        public void XMTR_IGNORE_ALL_RESPONSE_CODES()
        {
            m_CurrentMethod.Cmd48ClearResponseCodeAbortValues();
            m_CurrentMethod.Cmd48ClearResponseCodeRetryValues();
        }

        public void XMTR_IGNORE_COMM_ERROR()
        {
            m_CurrentMethod.Cmd48CommErrorAbortMask = CHCFDDMethodData.C_IGNORE_COMM_ERROR;
            m_CurrentMethod.Cmd48CommErrorRetryMask = CHCFDDMethodData.C_IGNORE_COMM_ERROR;
        }

        public void XMTR_IGNORE_COMM_STATUS(byte comm_status)
        {
            m_CurrentMethod.Cmd48CommStatusAbortMask &= (byte)~comm_status;
            m_CurrentMethod.Cmd48CommStatusRetryMask &= (byte)~comm_status;
        }

        /// <summary>
        /// Removes the given data from both the abort and the retry settings of the Cmd48 checks.
        /// </summary>
        public void XMTR_IGNORE_DATA(byte[] data)
        {
            m_CurrentMethod.Cmd48RemoveDataAbortValues(data);
            m_CurrentMethod.Cmd48RemoveDataRetryValues(data);
        }

        public void XMTR_IGNORE_DEVICE_STATUS(byte device_status)
        {
            m_CurrentMethod.Cmd48DeviceStatusAbortMask &= (byte)~device_status;
            m_CurrentMethod.Cmd48DeviceStatusRetryMask &= (byte)~device_status;
        }

        public void XMTR_IGNORE_NO_DEVICE()
        {
            m_CurrentMethod.Cmd48NoDeviceAbortMask = CHCFDDMethodData.C_IGNORE_NO_DEVICE;
            m_CurrentMethod.Cmd48NoDeviceRetryMask = CHCFDDMethodData.C_IGNORE_NO_DEVICE;
        }

        public void XMTR_IGNORE_RESPONSE_CODE(byte response_code)
        {
            m_CurrentMethod.Cmd48RemoveResponseCodeAbortValue(response_code);
            m_CurrentMethod.Cmd48RemoveResponseCodeRetryValue(response_code);
        }

        //
        // HART Communication Builtins
        //

        public bool ACKNOWLEDGE_async(string prompt)
        {
            // The pause begins only after the calling step returns; the following step runs when
            // Next is clicked.
            m_MethEnv.MethodGUI.Label = prompt;
            return InteractUser();
        }

        /// <summary>
        /// Fills each %{i} in the prompt with the current value of par_names[i]. A missing
        /// parameter or placeholder cancels the prompt and returns false.
        /// </summary>
        public bool acknowledge_async(string prompt, string[] par_names)
        {
            if (!FillParameterValues(ref prompt, par_names))
            {
                return false;
            }

            return ACKNOWLEDGE_async(prompt);
        }

        /// <summary>
        /// Sets the label only, without pausing or claiming an action.
        /// </summary>
        public void PUT_MESSAGE(string message)
        {
            m_MethEnv.MethodGUI.Label = message;
        }

        /// <summary>
        /// Nothing is shown when a parameter or a placeholder is missing.
        /// </summary>
        public void put_message(string message, string[] par_names)
        {
            if (!FillParameterValues(ref message, par_names))
            {
                return;
            }

            PUT_MESSAGE(message);
        }

        /// <summary>
        /// Unlike acknowledge_async, a failed substitution is ignored: the prompt is shown with
        /// whatever placeholders were filled before the failure, possibly none.
        /// </summary>
        public void display_async(string prompt, string[] par_names)
        {
            FillParameterValues(ref prompt, par_names);

            m_MethEnv.MethodGUI.Label = prompt;
            InteractUser();
        }

        /// <summary>
        /// delay_time is in seconds, as SetTimer stores it; the prompt stays visible while the
        /// timer runs.
        /// </summary>
        public void DELAY_async(uint delay_time, string prompt)
        {
            m_MethEnv.MethodGUI.Label = prompt;
            SetTimer(delay_time);
        }

        public void delay_async(uint delay_time, string prompt, string[] par_names)
        {
            if (!FillParameterValues(ref prompt, par_names))
            {
                return;
            }

            DELAY_async(delay_time, prompt);
        }

        public void DELAY_TIME_async(uint delay_time)
        {
            SetTimer(delay_time);
        }

        /// <summary>
        /// Validates the name, then queues it on this step's communication request. Several calls
        /// in one step are sent together once the step returns, and send_asyncend reads the result
        /// in the step that runs after the response.
        /// </summary>
        public bool send_asyncstart(string par_name, bool write)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            if (write)
            {
                AddWriteParameter(par_name);
            }
            else
            {
                AddReadParameter(par_name);
            }

            return true;
        }

        /// <summary>
        /// Reads the stored status after the response. cmd_status receives the response code, comm
        /// status and device status, in that order. Only a non-zero comm status gives BI_COMM_ERR;
        /// the response code and device status do not affect the result.
        /// </summary>
        public DDBuiltinResult send_asyncend(string par_name, ref byte[] cmd_status)
        {
            cmd_status = new byte[3];

            HARTCommandStatus status;

            status = m_MethEnv.MethodDataModel.GetParameterStatus(par_name);
            cmd_status[0] = status.ResponseCode;
            cmd_status[1] = status.CommStatus;
            cmd_status[2] = status.DeviceStatus;

            if (status.CommStatus != 0x00)
            {
                return DDBuiltinResult.BI_COMM_ERR;
            }

            return DDBuiltinResult.BI_SUCCESS;
        }

        /// <summary>
        /// Runs the auto-send-Cmd48 subflow with the name and direction as its arguments, returning
        /// to the step after the caller. The return value reflects only the existence check.
        /// </summary>
        public bool send_command_asyncstart(string par_name, bool write)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            GoSubFlow(CSUBFLOW_AUTO_SEND_CMD48, new object[] { par_name, write });

            return true;
        }

        /// <summary>
        /// Like send_asyncend, but without handing out the status bytes.
        /// </summary>
        public DDBuiltinResult send_command_asyncend(string par_name)
        {
            var status = m_MethEnv.MethodDataModel.GetParameterStatus(par_name);
            if (status.CommStatus != 0x00)
            {
                return DDBuiltinResult.BI_COMM_ERR;
            }

            return DDBuiltinResult.BI_SUCCESS;
        }

        public bool ext_send_command_asyncstart(string par_name, bool write)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            GoSubFlow(CSUBFLOW_AUTO_SEND_CMD48, new object[] { par_name, write });

            return true;
        }

        /// <summary>
        /// Checks the parameter's own status first, then the Cmd48 parameter's, and returns the
        /// first BI_COMM_ERR. more_data_info receives the Cmd48 value when that value is a byte
        /// array; otherwise the cast throws and the caller's value is left unchanged.
        /// </summary>
        public DDBuiltinResult ext_send_command_asyncend(string par_name, ref byte[] cmd_status, ref byte[] more_data_status, ref byte[] more_data_info)
        {
            more_data_status = new byte[3];

            var result = send_asyncend(par_name, ref cmd_status);
            if (result != DDBuiltinResult.BI_SUCCESS)
            {
                return result;
            }

            result = send_asyncend(m_MethEnv.MethodDataModel.GetCmd48Name(), ref more_data_status);
            if (result != DDBuiltinResult.BI_SUCCESS)
            {
                return result;
            }

            try
            {
                more_data_info = (byte[])m_MethEnv.MethodDataModel.GetParameterValue(m_MethEnv.MethodDataModel.GetCmd48Name());
            }
            catch
            {
            }

            return DDBuiltinResult.BI_SUCCESS;
        }

        /// <summary>
        /// Queues a read of the Cmd48 parameter as this step's communication.
        /// </summary>
        public bool get_more_status_asyncstart()
        {
            return send_asyncstart(m_MethEnv.MethodDataModel.GetCmd48Name(), false);
        }

        /// <summary>
        /// Same Cmd48 status and data handling as the second half of ext_send_command_asyncend.
        /// </summary>
        public DDBuiltinResult get_more_status_asyncend(ref byte[] more_data_status, ref byte[] more_data_info)
        {
            var result = send_asyncend(m_MethEnv.MethodDataModel.GetCmd48Name(), ref more_data_status);
            if (result != DDBuiltinResult.BI_SUCCESS)
            {
                return result;
            }

            try
            {
                more_data_info = (byte[])m_MethEnv.MethodDataModel.GetParameterValue(m_MethEnv.MethodDataModel.GetCmd48Name());
            }
            catch
            {
            }

            return DDBuiltinResult.BI_SUCCESS;
        }

        //
        // HCF Interaction Builtins
        //

        public void GET_LOCAL_VAR_VALUE_asyncstart(string prompt, object local_var)
        {
            // Pre-fills the input field with the current value's text and pauses. The matching
            // asyncend, called in the step that runs after Next, collects the entry, since
            // local_var is passed by value here.
            m_MethEnv.MethodGUI.Label = prompt;
            m_MethEnv.MethodGUI.SetInputField(local_var.ToString(), "");
            InteractUser();
        }

        /// <summary>
        /// Returns whatever the GUI input field holds, then clears the label and the field so the
        /// next prompt starts empty. The result is always BI_SUCCESS.
        /// </summary>
        public DDBuiltinResult GET_LOCAL_VAR_VALUE_asyncend(ref object local_var)
        {
            m_MethEnv.MethodGUI.Label = "";
            local_var = m_MethEnv.MethodGUI.GetInputFieldValue();
            m_MethEnv.MethodGUI.SetInputField(string.Empty, "");

            return DDBuiltinResult.BI_SUCCESS;
        }

        /// <summary>
        /// Substitution failures are ignored, as in display_async.
        /// </summary>
        public void get_local_var_value_asyncstart(string prompt, string[] par_names, object local_var)
        {
            FillParameterValues(ref prompt, par_names);

            GET_LOCAL_VAR_VALUE_asyncstart(prompt, local_var);
        }

        public DDBuiltinResult get_local_var_value_asyncend(ref object local_var)
        {
            return GET_LOCAL_VAR_VALUE_asyncend(ref local_var);
        }

        /// <summary>
        /// Shows the device parameter in the GUI and pauses. If the GUI cannot show it, no pause is
        /// requested and false is returned. The matching asyncend hides the parameter again.
        /// </summary>
        public bool GET_DEV_VAR_VALUE_asyncstart(string prompt, string par_name)
        {
            m_MethEnv.MethodGUI.Label = prompt;
            if (!m_MethEnv.MethodGUI.ShowParameter(par_name, true, false))
            {
                return false;
            }

            InteractUser();
            return true;
        }

        /// <summary>
        /// BI_ERROR only when the GUI could not hide the parameter.
        /// </summary>
        public DDBuiltinResult GET_DEV_VAR_VALUE_asyncend(string par_name)
        {
            m_MethEnv.MethodGUI.Label = "";
            if (m_MethEnv.MethodGUI.HideParameter(par_name))
            {
                return DDBuiltinResult.BI_SUCCESS;
            }

            return DDBuiltinResult.BI_ERROR;
        }

        public bool get_dev_var_value_asyncstart(string prompt, string[] par_names, string par_name)
        {
            if (!FillParameterValues(ref prompt, par_names))
            {
                return false;
            }

            return GET_DEV_VAR_VALUE_asyncstart(prompt, par_name);
        }

        public DDBuiltinResult get_dev_var_value_asyncend(string par_name)
        {
            return GET_DEV_VAR_VALUE_asyncend(par_name);
        }

        /// <summary>
        /// Options are separated by ';'. Example: "Low;Medium;High" gives three entries, with index
        /// 0 preselected.
        /// </summary>
        public void SELECT_FROM_LIST_asyncstart(string prompt, string option_list)
        {
            m_MethEnv.MethodGUI.Label = prompt;
            m_MethEnv.MethodGUI.SetSelection(option_list.Split(new[] { ';' }), 0, "");
            InteractUser();
        }

        /// <summary>
        /// Returns the selected index, then clears the list by passing null.
        /// </summary>
        public int SELECT_FROM_LIST_asyncend()
        {
            var index = m_MethEnv.MethodGUI.GetSelection();
            m_MethEnv.MethodGUI.SetSelection(null, 0, "");
            return index;
        }

        public void select_from_list_asyncstart(string prompt, string[] par_names, string option_list)
        {
            FillParameterValues(ref prompt, par_names);

            SELECT_FROM_LIST_asyncstart(prompt, option_list);
        }

        public int select_from_list_asyncend()
        {
            return SELECT_FROM_LIST_asyncend();
        }

        /// <summary>
        /// The assign builtins check that the parameter exists and return the data model's own
        /// result of storing the value, passed as the given type.
        /// </summary>
        public bool assign_double(string par_name, double new_value)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            return m_MethEnv.MethodDataModel.SetParameterValue(par_name, new_value);
        }

        public bool dassign(string par_name, double new_value)
        {
            return assign_double(par_name, new_value);
        }

        public bool assign_float(string par_name, float new_value)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            return m_MethEnv.MethodDataModel.SetParameterValue(par_name, new_value);
        }

        public bool fassign(string par_name, float new_value)
        {
            return assign_float(par_name, new_value);
        }

        public bool assign_int(string par_name, int new_value)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            return m_MethEnv.MethodDataModel.SetParameterValue(par_name, new_value);
        }

        public bool iassign(string par_name, int new_value)
        {
            return assign_int(par_name, new_value);
        }

        /// <summary>
        /// Copies the source's current value object as it is, without conversion.
        /// </summary>
        public bool assign_var(string destination_par_name, string source_par_name)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(destination_par_name) ||
                !m_MethEnv.MethodDataModel.IsParameterExist(source_par_name))
            {
                return false;
            }

            return m_MethEnv.MethodDataModel.SetParameterValue(destination_par_name, m_MethEnv.MethodDataModel.GetParameterValue(source_par_name));
        }

        public bool vassign(string destination_par_name, string source_par_name)
        {
            return assign_var(destination_par_name, source_par_name);
        }

        public bool lassign(string par_name, long new_value)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return false;
            }

            return m_MethEnv.MethodDataModel.SetParameterValue(par_name, new_value);
        }

        /// <summary>
        /// A missing parameter and any exception while reading or converting the value both yield
        /// 0, so 0 also stands for failure.
        /// </summary>
        public double float_value(string par_name)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return 0;
            }

            try
            {
                return (double)m_MethEnv.MethodDataModel.GetParameterValue(par_name);
            }
            catch
            {
                return 0;
            }
        }

        public double fvar_value(string par_name)
        {
            return float_value(par_name);
        }

        /// <summary>
        /// Same pattern as float_value, for int.
        /// </summary>
        public int int_value(string par_name)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return 0;
            }

            try
            {
                return (int)m_MethEnv.MethodDataModel.GetParameterValue(par_name);
            }
            catch
            {
                return 0;
            }
        }

        public int ivar_value(string par_name)
        {
            return int_value(par_name);
        }

        /// <summary>
        /// Same pattern as float_value, for long.
        /// </summary>
        public long long_value(string par_name)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return 0;
            }

            try
            {
                return (long)m_MethEnv.MethodDataModel.GetParameterValue(par_name);
            }
            catch
            {
                return 0;
            }
        }

        public long lvar_value(string par_name)
        {
            return long_value(par_name);
        }

        /// <summary>
        /// Shows the dictionary label and the data model's text for the status byte, then pauses
        /// for Next.
        /// </summary>
        public void display_comm_status_async(byte comm_status_value)
        {
            m_MethEnv.MethodGUI.Label = m_MethEnv.MethodDataModel.GetDictionaryText("communication_status");
            m_MethEnv.MethodGUI.OutputField = m_MethEnv.MethodDataModel.GetHARTCommStatusString(comm_status_value);
            InteractUser();
        }

        public void display_device_status_async(byte device_status_value)
        {
            m_MethEnv.MethodGUI.Label = m_MethEnv.MethodDataModel.GetDictionaryText("device_status");
            m_MethEnv.MethodGUI.OutputField = m_MethEnv.MethodDataModel.GetHARTDeviceStatusString(device_status_value);
            InteractUser();
        }

        /// <summary>
        /// The number of the command goes into %{0} of the dictionary template. The output reads as
        /// code, dash, text, for example "5 - " followed by the data model's text for code 5 of
        /// that command.
        /// </summary>
        public void display_response_status_async(byte cmd_number, byte response_code_value)
        {
            var labelTextTemplate = m_MethEnv.MethodDataModel.GetDictionaryText("response_code_for_cmd_x");
            FillPlaceholders(ref labelTextTemplate, new[] { cmd_number.ToString() });
            m_MethEnv.MethodGUI.Label = labelTextTemplate;
            m_MethEnv.MethodGUI.OutputField = response_code_value + " - " +
               m_MethEnv.MethodDataModel.GetHARTCmdResponseCodeText(cmd_number, response_code_value);
            InteractUser();
        }

        /// <summary>
        /// Shows nothing and requests no pause when the parameter is missing or status_code does
        /// not have exactly one bit set. For example, 4 is shown but 6 is not.
        /// </summary>
        public void display_xmtr_status_async(string par_name, long status_code)
        {
            if (!m_MethEnv.MethodDataModel.IsParameterExist(par_name))
            {
                return;
            }

            if (!IsOnlyOneBitSet(status_code))
            {
                return;
            }

            var labelTextTemplate = m_MethEnv.MethodDataModel.GetDictionaryText("bitcoded_value_par_x");
            FillPlaceholders(ref labelTextTemplate, new[] { m_MethEnv.MethodDataModel.GetParameterLabel(par_name) });
            m_MethEnv.MethodGUI.Label = labelTextTemplate;
            m_MethEnv.MethodGUI.OutputField = m_MethEnv.MethodDataModel.GetBitCodedParameterValueString(par_name, status_code);
            InteractUser();
        }

        /// <summary>
        /// Truncates to response_string_length when it is positive; 0 or less keeps the full text.
        /// Example: a limit of 10 on a 25-character text keeps the first 10 characters.
        /// </summary>
        public void rspcode_string_async(byte cmd_number, byte response_code, ref string response_string, int response_string_length)
        {
            response_string = m_MethEnv.MethodDataModel.GetHARTCmdResponseCodeText(cmd_number, response_code);
            if (response_string_length > 0 &&
                response_string.Length > response_string_length)
            {
                response_string = response_string.Substring(0, response_string_length);
            }
        }

        /// <summary>
        /// status_string stays as the caller passed it when status_code does not have exactly one
        /// bit set.
        /// </summary>
        public void get_status_code_string_async(string par_name, long status_code, ref string status_string, int status_string_length)
        {
            if (!IsOnlyOneBitSet(status_code))
            {
                return;
            }

            status_string = m_MethEnv.MethodDataModel.GetBitCodedParameterValueString(par_name, status_code);
            if (status_string_length > 0 &&
                status_string.Length > status_string_length)
            {
                status_string = status_string.Substring(0, status_string_length);
            }
        }

        /// <summary>
        /// An empty dictionary text counts as not found and returns false; otherwise truncation
        /// works as in rspcode_string_async.
        /// </summary>
        public bool get_dictionary_string(string dict_string_name, ref string str, int max_str_len)
        {
            str = "";

            str = m_MethEnv.MethodDataModel.GetDictionaryText(dict_string_name);
            if (str.Length == 0)
            {
                return false;
            }

            if (max_str_len > 0 &&
                str.Length > max_str_len)
            {
                str = str.Substring(0, max_str_len);
            }

            return true;
        }

        //
        // outside of IHCFDDBuiltin
        //

        public struct HARTCommandStatus
        {
            /// <summary>
            /// Status bytes of a parameter's last exchange; send_asyncend hands them out in the
            /// order response code, comm status, device status.
            /// </summary>
            public byte CommStatus;
            public byte ResponseCode;
            public byte DeviceStatus;
        }

        /// <summary>
        /// actNone marks an empty action slot; SetNextActionInt only accepts a request while the
        /// next-action slot holds it.
        /// </summary>
        public enum enumActionType : int
        {
            actNone,
            actAbort,
            actCommunication,
            actNextStep,
            actTimer,
            actUserInteraction,
            actCompleted
        }

        /// <summary>
        /// Replaces each entry of aParNames in place with the parameter's current value as text, so
        /// the caller's array holds values afterwards, then fills the %{i} placeholders. A missing
        /// parameter returns before any placeholder is touched. Example: "Value: %{0}" with ["PV"]
        /// gives "Value: " followed by the ToString text of PV's value.
        /// </summary>
        private bool FillParameterValues(ref string aString, string[] aParNames)
        {
            for (var i = 0; i < aParNames.Length; i++)
            {
                if (!m_MethEnv.MethodDataModel.IsParameterExist(aParNames[i]))
                {
                    return false;
                }

                aParNames[i] = m_MethEnv.MethodDataModel.GetParameterValue(aParNames[i]).ToString();
            }

            if (!FillPlaceholders(ref aString, aParNames))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Finds the lowest set bit and checks that the number equals it. Examples: 8 has bit 3 and
        /// 8 - 8 = 0, so true; 12 has bit 2 and 4 - 12 is not 0, so false; 0 has no bit set and
        /// returns false. long.MinValue counts as one bit, since 1L &lt;&lt; 63 equals it.
        /// </summary>
        private bool IsOnlyOneBitSet(long number)
        {
            for (var i = 0; i < 64; i++)
            {
                if (((1L << i) & number) != 0)
                {
                    return ((1L << i) - number) == 0;
                }
            }

            return false;
        }
    }
}
