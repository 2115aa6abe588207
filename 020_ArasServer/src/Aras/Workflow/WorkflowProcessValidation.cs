/*
 * Builds an in-memory graph of a workflow process's current activities and paths, and uses it to
 * complete an activity and re-create closed activities that a run path leads back into. The
 * constructor loads uncloned activities and paths from the database and numbers the activities
 * reachable from the start activity in breadth-first order. From that numbering it derives an
 * incoming-path matrix and two backward-walk maps. CompleteActivity closes the activity, runs the
 * chosen paths, rebuilds the affected wrappers and passes the path targets to RestoreIfRequires
 * before activating them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Aras.Server.Core;
using System.Data.Common;

namespace Aras.Workflow
{
    internal class WorkflowProcessValidation
    {
        #region Variables
        private readonly CallContext _callContext;
        private WorkflowProcess _processToValidate;
        private List<ActivityValidationWrap> _processActivities;
        private List<WorkflowProcessPath> _processPaths;
        private List<ActivityValidationWrap> _mappedActivities;
        /// <summary>
        /// Square matrix sized by Activities.Count; entry [target][source] is true when a path
        /// leads from the mapped activity at index source into the one at index target, both being
        /// indexes into MappedActivities.
        /// </summary>
        private bool[][] _incomingPathMap;
        /// <summary>
        /// Per mapped activity, counts how often each ancestor is reached while walking incoming
        /// paths backwards; built by AddCurrentIncomingsToMap and also required by IsMapped.
        /// </summary>
        private int[][] _fullIncomingMap;
        /// <summary>
        /// For each mapped activity, one visited-set per simple backward route to the start
        /// activity, as collected by AddCurrentPathToMap.
        /// </summary>
        private List<bool[]>[] _fullPathMap;
        #endregion

        #region Properties
        internal CallContext Context { get { return _callContext; } }
        /// <summary>
        /// False when the constructor got a null process or when either query returned no rows,
        /// since the loaders return null instead of an empty list.
        /// </summary>
        internal bool IsInited
        {
            get
            {
                return Process != null
                        && Activities != null
                        && Paths != null;
            }
        }
        /// <summary>
        /// Also requires a start activity, because the full incoming map is only built after
        /// GenerateSimpleIncomingMap succeeds.
        /// </summary>
        internal bool IsMapped
        {
            get
            {
                return IsInited
                        && MappedActivities != null
                        && _fullIncomingMap != null;
            }
        }
        internal List<ActivityValidationWrap> Activities
        {
            get
            {
                return _processActivities;
            }
            private set
            {
                _processActivities = value;
            }
        }
        internal List<ActivityValidationWrap> MappedActivities
        {
            get
            {
                return _mappedActivities;
            }
            private set
            {
                _mappedActivities = value;
            }
        }
        internal List<WorkflowProcessPath> Paths
        {
            get
            {
                return _processPaths;
            }
            private set
            {
                _processPaths = value;
            }
        }
        internal WorkflowProcess Process
        {
            get
            {
                return _processToValidate;
            }
            private set
            {
                _processToValidate = value;
            }
        }
        #endregion

        #region Init
        /// <summary>
        /// With a null process nothing is loaded and the object stays uninitialised, so the lookup
        /// methods such as FindOutgoingPaths and FindStartActivity return null.
        /// </summary>
        internal WorkflowProcessValidation(CallContext context, WorkflowProcess instantiatedProcess)
        {
            if (instantiatedProcess != null)
            {
                this._callContext = context;
                this.Process = instantiatedProcess;
                Initialize();
            }
        }

        /// <summary>
        /// Order matters: the simple map needs Activities and Paths, the full incoming map builds
        /// the simple map first, and the path map runs only once IsMapped is true.
        /// </summary>
        private void Initialize()
        {
            Activities = this.GetAllActivities();
            Paths = this.GetAllPaths();
            GenerateFullIncomingMap();
            GenerateFullPathMap();
        }

        /// <summary>
        /// Replaces the cached wrapper with a new one built from the id after its state changed,
        /// keeping its position in MappedActivities; unknown or empty ids are ignored.
        /// </summary>
        private void RefreshMappedActivity(string activityId)
        {
            if (!string.IsNullOrEmpty(activityId))
            {
                int activityListItemIndex = FindActivityListIndex(MappedActivities, activityId);
                if (activityListItemIndex != -1)
                {
                    MappedActivities[activityListItemIndex] = new ActivityValidationWrap(Context, activityId);
                }
            }
        }

        private void RefreshProcessPaths()
        {
            Paths = this.GetAllPaths();
        }
        #endregion

        #region Source data gathering
        /// <summary>
        /// Returns null rather than an empty list when the process has no activities; rows whose
        /// CLONED_AS is set are excluded so only current activities are wrapped.
        /// </summary>
        private List<ActivityValidationWrap> GetAllActivities()
        {
            List<ActivityValidationWrap> activityList = null;
            InnovatorDatabase db = Context.DB.InnDatabase;
            string sqlStatement = @"SELECT act.id 
FROM   " + db.GetTableName("ACTIVITY") + @" act 
       INNER JOIN " + db.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + @" wpa 
         ON act.id = wpa.related_id 
WHERE wpa.source_id = @id AND act.[CLONED_AS] IS NULL";
            InnovatorDBCommandParameterCollection cmdParams = new InnovatorDBCommandParameterCollection();
            cmdParams.Add("@id", InnovatorDataType.item_, this.Process.Id);
            InnovatorDataSet ds = db.ExecuteSelectCommand(sqlStatement, cmdParams);
            if (!ds.Eof)
            {
                activityList = new List<ActivityValidationWrap>();
                ds.MoveFirst();

                while (!ds.Eof)
                {
                    activityList.Add(new ActivityValidationWrap(Context, ds["id"].ToString()));
                    ds.MoveNext();
                }
            }
            return activityList;
        }

        /// <summary>
        /// Loads only paths whose source belongs to this process and whose source and target are
        /// both uncloned, ordered by name; returns null when there are none.
        /// </summary>
        private List<WorkflowProcessPath> GetAllPaths()
        {
            List<WorkflowProcessPath> pathList = null;
            InnovatorDatabase db = Context.DB.InnDatabase;
            string sqlStatement = @"SELECT wpp.[ID], wpp.[NAME], wpp.[IS_DEFAULT], wpp.[IS_OVERRIDE], wpp.[IS_COMPLETE], wpp.[SOURCE_ID], wpp.[RELATED_ID] 
FROM   " + db.GetTableName("WORKFLOW_PROCESS_PATH") + @" wpp 
       INNER JOIN " + db.GetTableName("ACTIVITY") + @" act 
         ON wpp.[RELATED_ID] = act.[ID] 
       INNER JOIN " + db.GetTableName("WORKFLOW_PROCESS_ACTIVITY") + @" wpa 
         ON wpa.[RELATED_ID] = wpp.[SOURCE_ID] 
WHERE  wpa.[SOURCE_ID] = @process_id 
       AND act.[CLONED_AS] IS NULL 
       AND wpp.[SOURCE_ID] IN (SELECT ID FROM innovator.ACTIVITY WHERE CLONED_AS is NULL) 
ORDER  BY wpp.[NAME] ";
            InnovatorDBCommandParameterCollection cmdParams = new InnovatorDBCommandParameterCollection();
            cmdParams.Add("@process_id", InnovatorDataType.item_, this.Process.Id);
            InnovatorDataSet ds = db.ExecuteSelectCommand(sqlStatement, cmdParams);
            if (!ds.Eof)
            {
                pathList = new List<WorkflowProcessPath>();
                ds.MoveFirst();

                while (!ds.Eof)
                {
                    pathList.Add(new PathValidationWrap(ds));
                    ds.MoveNext();
                }
            }
            return pathList;
        } 
        #endregion

        #region Map generation
        /// <summary>
        /// Breadth-first walk from the start activity: each round stamps the frontier with an
        /// iteration number and consecutive MappedIndex values, then gathers unmapped targets of
        /// their outgoing paths as the next frontier. The start therefore gets index 0, which
        /// AddCurrentPathToMap relies on, and activities unreachable from it stay unmapped.
        /// Example: with S-&gt;A, S-&gt;B and A-&gt;C the rounds are [S], [A,B], [C], giving
        /// indexes 0,1,2,3 and iteration numbers 1,2,2,3.
        /// </summary>
        private bool GenerateSimpleIncomingMap()
        {
            ActivityValidationWrap startActivity = FindStartActivity();
            if (startActivity == null)
            {
                return false;
            }

            MappedActivities = new List<ActivityValidationWrap>();
            List<ActivityValidationWrap> completedActivities = new List<ActivityValidationWrap>();
            List<ActivityValidationWrap> currActivityList = new List<ActivityValidationWrap>();
            ActivityValidationWrap outgoingActivity = null;
            int currIterationNum = 0;
            int currFullIndex = 0;

            currActivityList.Add(startActivity);
            List<WorkflowProcessPath> processPaths = null;
            int currActIndex = 0;

            while (currActivityList.Count > 0)
            {
                currIterationNum++;
                for (int i = 0; i <= currActivityList.Count - 1; i++)
                {
                    currActivityList[i].IterationNumber = currIterationNum;
                    currActivityList[i].MappedIndex = currFullIndex;
                    currFullIndex++;
                }
                completedActivities.AddRange(currActivityList);
                // completedActivities holds only this round's frontier because it is cleared at
                // the end of each round, so no activity is added to MappedActivities twice.
                MappedActivities.AddRange(completedActivities);
                currActivityList.Clear();
                foreach (WorkflowProcessActivity currentActivity in completedActivities)
                {
                    processPaths = this.FindOutgoingPaths(currentActivity);
                    if (processPaths != null)
                    {
                        foreach (WorkflowProcessPath path in processPaths)
                        {
                            currActIndex = FindActivityListIndex(this.Activities, path.RelatedId);
                            if (currActIndex != -1)
                            {
                                outgoingActivity = this.Activities[currActIndex];
                                // Both checks stop loops and converging paths from enqueuing an
                                // activity again.
                                if (!MappedActivities.Contains(outgoingActivity)
                                    && !currActivityList.Contains(outgoingActivity))
                                {
                                    currActivityList.Add(outgoingActivity);
                                }
                            }
                        }
                    }
                }

                completedActivities.Clear();
            }

            // Sized by all activities but indexed by mapped positions, so rows and columns past
            // MappedActivities.Count stay false.
            _incomingPathMap = CreateJaggedArray<bool>(this.Activities.Count);
            for (int i = 0; i <= MappedActivities.Count - 1; i++)
            {
                outgoingActivity = MappedActivities[i];
                processPaths = this.FindOutgoingPaths(outgoingActivity);
                if (processPaths != null)
                {
                    foreach (WorkflowProcessPath path in processPaths)
                    {
                        currActIndex = FindActivityListIndex(MappedActivities, path.RelatedId);
                        if (currActIndex != -1)
                        {
                            // Row is the target's mapped index, column the source's; with the
                            // numbering above, path S->A sets [1][0].
                            _incomingPathMap[currActIndex][i] = true;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Matches by ordinal string equality on SourceId; returns null, not an empty list, when
        /// nothing matches or the object is uninitialised, so callers must null-check.
        /// </summary>
        internal List<WorkflowProcessPath> FindOutgoingPaths(WorkflowProcessActivity activity)
        {
            List<WorkflowProcessPath> resultList = null;
            if (activity != null && this.IsInited)
            {
                resultList = (from pathItem in this.Paths
                              where string.Equals(pathItem.SourceId, activity.Id)
                              select pathItem).ToList();

                if (resultList.Count == 0)
                {
                    resultList = null;
                }
            }
            return resultList;
        }

        /// <summary>
        /// Same as FindOutgoingPaths but matches the path's target, RelatedId.
        /// </summary>
        internal List<WorkflowProcessPath> FindIncomingPaths(WorkflowProcessActivity activity)
        {
            List<WorkflowProcessPath> resultList = null;
            if (activity != null && this.IsInited)
            {
                resultList = (from pathItem in this.Paths
                              where string.Equals(pathItem.RelatedId, activity.Id)
                              select pathItem).ToList();

                if (resultList.Count == 0)
                {
                    resultList = null;
                }
            }
            return resultList;
        }

        /// <summary>
        /// Linear search returning the first index whose Id equals activityId, or -1 for a null
        /// list, an empty id or no match.
        /// </summary>
        private static int FindActivityListIndex(IList<ActivityValidationWrap> activityList, string activityId)
        {
            int pathIndex = -1;
            if (activityList != null && !string.IsNullOrEmpty(activityId))
            {
                for (int i = 0; i <= activityList.Count - 1; i++)
                {
                    if (string.Equals(activityList[i].Id, activityId))
                    {
                        pathIndex = i;
                        break;
                    }
                }

            }
            return pathIndex;
        }

        internal WorkflowProcessActivity FindMappedActivity(string activityId)
        {
            if (!string.IsNullOrEmpty(activityId))
            {
                int pathIndex = FindActivityListIndex(MappedActivities, activityId);
                if (pathIndex != -1)
                {
                    return MappedActivities[pathIndex];
                }
            }
            return null;
        }

        /// <summary>
        /// Returns the first activity flagged IsStart in load order; null when none exists, which
        /// stops all map building.
        /// </summary>
        internal ActivityValidationWrap FindStartActivity()
        {
            if (IsInited)
            {
                foreach (ActivityValidationWrap item in Activities)
                {
                    if (item.IsStart)
                    {
                        return item;
                    }
                }
            }
            return null;
        } 
        #endregion

        #region Map with full inheritance
        private void GenerateFullIncomingMap()
        {
            if (IsInited && GenerateSimpleIncomingMap())
            {
                // Row r receives, for the mapped activity at index r, per-ancestor counts from
                // AddCurrentIncomingsToMap.
                _fullIncomingMap = CreateJaggedArray<int>(this.Activities.Count);
                for (int mappedAct = 0; mappedAct <= MappedActivities.Count - 1; mappedAct++)
                {
                    AddCurrentIncomingsToMap(_fullIncomingMap[mappedAct], mappedAct, null);
                }
            }
        }

        /// <summary>
        /// Walks incoming paths backwards depth-first, giving each branch its own copy of the
        /// visited flags so separate routes can revisit a shared ancestor. A predecessor's counter
        /// in fullMap rises when the walk into it returns true; the walk returns false if the
        /// activity was already visited on this route or all its predecessors were. Example with
        /// chain 0-&gt;1-&gt;2 from index 2: activity 0 has no predecessors and returns true, so
        /// fullMap becomes [1,1,0].
        /// </summary>
        internal bool AddCurrentIncomingsToMap(int[] fullMap, int activityIndex, bool[] passedActivities)
        {
            int activityCount = MappedActivities.Count;
            if (passedActivities == null)
            {
                passedActivities = new bool[activityCount];
            }
            else if (passedActivities[activityIndex])
            {
                return false;
            }

            passedActivities[activityIndex] = true;
            int childOutgoingActivities = 0;
            int passedOutgoingActivities = 0;
            bool[] tempPassedArray;
            for (int activity = 0; activity <= Activities.Count - 1; activity++)
            {
                if (_incomingPathMap[activityIndex][activity])
                {
                    childOutgoingActivities++;
                    if (!passedActivities[activity])
                    {
                        tempPassedArray = new bool[activityCount];
                        // Copying keeps sibling branches independent; one shared array would hide
                        // an ancestor from a second branch that also reaches it.
                        Array.Copy(passedActivities, tempPassedArray, activityCount);
                        if (AddCurrentIncomingsToMap(fullMap, activity, tempPassedArray))
                        {
                            fullMap[activity]++;
                        }
                    }
                    else
                    {
                        passedOutgoingActivities++;
                    }
                }
            }

            // An activity with no incoming paths, such as the start, returns true.
            if (childOutgoingActivities > 0 && childOutgoingActivities == passedOutgoingActivities)
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        private void GenerateFullPathMap()
        {
            if (this.IsMapped)
            {
                // One slot beyond Activities.Count is allocated; only indexes of mapped activities
                // are filled.
                _fullPathMap = new List<bool[]>[this.Activities.Count + 1];
                for (int i = 0; i <= MappedActivities.Count - 1; i++)
                {
                    _fullPathMap[i] = new List<bool[]>();
                    AddCurrentPathToMap(_fullPathMap[i], i, null);
                }
            }
        }

        /// <summary>
        /// Collects the visited set of each simple backward route from activityIndex to index 0,
        /// the start activity. In the diamond 0-&gt;1, 0-&gt;2, 1-&gt;3, 2-&gt;3, calling it for 3
        /// adds two arrays, flagging {0,1,3} and {0,2,3}.
        /// </summary>
        internal void AddCurrentPathToMap(List<bool[]> pathList, int activityIndex, bool[] passedActivities)
        {
            int activityCount = MappedActivities.Count;
            if (passedActivities == null)
            {
                passedActivities = new bool[activityCount];
            }
            else if (passedActivities[activityIndex])
            {
                return;
            }

            passedActivities[activityIndex] = true;
            if (activityIndex == 0)
            {
                // The array itself is stored, which is why each recursive step works on a fresh
                // copy.
                pathList.Add(passedActivities);
                return;
            }

            bool[] tempPassedArray;
            for (int activity = 0; activity <= Activities.Count - 1; activity++)
            {
                if (_incomingPathMap[activityIndex][activity] && !passedActivities[activity])
                {
                    tempPassedArray = new bool[activityCount];
                    Array.Copy(passedActivities, tempPassedArray, activityCount);
                    AddCurrentPathToMap(pathList, activity, tempPassedArray);
                }
            }
        }

        /// <summary>
        /// Maps each path to the mapped wrapper of its target, skipping unmapped targets and
        /// keeping duplicates when paths share a target; returns null when nothing is found.
        /// </summary>
        internal List<WorkflowProcessActivity> GetRelatedPathActivities(List<WorkflowProcessPath> pathList)
        {
            List<WorkflowProcessActivity> activityList = null;
            if (this.IsMapped && pathList != null)
            {
                WorkflowProcessPath currentPath = null;
                WorkflowProcessActivity currentActivity = null;
                activityList = new List<WorkflowProcessActivity>();
                for (int i = 0; i <= pathList.Count - 1; i++)
                {
                    currentPath = pathList[i];
                    currentActivity = FindMappedActivity(currentPath.RelatedId);
                    if (currentActivity != null)
                    {
                        activityList.Add(currentActivity);
                    }
                }

                if (activityList.Count == 0)
                {
                    activityList = null;
                }
            }
            return activityList;
        }
        #endregion

        /// <summary>
        /// Order matters: the closed activity's wrapper is rebuilt from its id right after Close,
        /// paths are run before their target wrappers are rebuilt, and restoration clones closed
        /// targets before they are activated.
        /// </summary>
        internal void CompleteActivity(WorkflowProcessActivity currentActivity
            , ActivityAssignment currentAssignment
            , List<WorkflowProcessPath> listOfPathsToRun)
        {
            if (currentActivity == null)
            {
                return;
            }

            bool refreshPaths = false;
            currentActivity.Close(Context, currentAssignment, this.Process);
            RefreshMappedActivity(currentActivity.Id);

            if (listOfPathsToRun != null && listOfPathsToRun.Count > 0)
            {
                // Captured before the paths run; rebuilding is skipped when the maps were never
                // built, because RefreshMappedActivity looks up MappedActivities.
                refreshPaths = this.IsMapped;
                WorkflowProcessPath.RunThroughPathList(
                            Context.DB.InnDatabase
                            , Context.Workflow
                            , Context.ApplyItem
                            , listOfPathsToRun
                            );
                if (refreshPaths)
                {
                    RefreshProcessPaths();
                    foreach (WorkflowProcessPath path in listOfPathsToRun)
                    {
                        // Targets are rebuilt so the closed checks in restoration see their state
                        // after the paths ran.
                        RefreshMappedActivity(path.RelatedId);
                    }
                }
                List<WorkflowProcessActivity> activatedActivities = GetRelatedPathActivities(listOfPathsToRun);

                this.RestoreIfRequires(activatedActivities);

                Context.Workflow.ActivateActivities(activatedActivities, false);
                Context.Workflow.ActivateActivities(activatedActivities, true);
            }
        }

        /// <summary>
        /// Single-path overload; a null path means the activity is only closed and nothing is run
        /// or activated.
        /// </summary>
        internal void CompleteActivity(WorkflowProcessActivity closingActivity, ActivityAssignment assignment, WorkflowProcessPath pathToRun)
        {
            List<WorkflowProcessPath> pathsToRun = null;
            if (pathToRun != null)
            {
                pathsToRun = new List<WorkflowProcessPath>();
                pathsToRun.Add(pathToRun);
            }
            CompleteActivity(closingActivity, assignment, pathsToRun);
        }

        /// <summary>
        /// Builds an itemCount by itemCount array of default values; returns null for zero or
        /// negative counts.
        /// </summary>
        private static TElementType[][] CreateJaggedArray<TElementType>(int itemCount)
        {
            if (itemCount > 0)
            {
                TElementType[][] jaggedArray = new TElementType[itemCount][];
                for (int i = 0; i <= itemCount - 1; i++)
                {
                    jaggedArray[i] = new TElementType[itemCount];
                }
                return jaggedArray;
            }
            return null;
        }

        /// <summary>
        /// Starts a forward walk from each closed activity in fromActivities and gathers each
        /// closed activity reached, once, into one shared list; open input activities are skipped.
        /// Returns null when the maps are missing or the input is null.
        /// </summary>
        internal List<WorkflowProcessActivity> FindRestorationCandidates(List<WorkflowProcessActivity> fromActivities)
        {
            if (this.IsMapped && fromActivities != null)
            {
                int startIndex = 0;
                List<WorkflowProcessActivity> restoredActivities = new List<WorkflowProcessActivity>();
                for (int i = 0; i <= fromActivities.Count - 1; i++)
                {
                    if (fromActivities[i].IsClosed)
                    {
                        startIndex = FindActivityListIndex(MappedActivities, fromActivities[i].Id);
                        this.FindCandidateIteration(MappedActivities[startIndex], restoredActivities);
                    }
                }
                return restoredActivities;
            }
            return null;
        }

        /// <summary>
        /// Depth-first walk along outgoing paths marked IsComplete, adding the start and each
        /// closed activity reached; the shared list doubles as the visited set, so cycles end.
        /// Example: closed A with complete A-&gt;B, B closed and B-&gt;A complete, yields [A, B].
        /// Returns startActivity unchanged.
        /// </summary>
        internal WorkflowProcessActivity FindCandidateIteration(ActivityValidationWrap startActivity, List<WorkflowProcessActivity> restoredActivities)
        {
            WorkflowProcessActivity resultActivity = startActivity;
            if (!restoredActivities.Contains(startActivity) && startActivity.IsClosed)
            {
                restoredActivities.Add(startActivity);
                int outgoingIndex = 0;
                ActivityValidationWrap outgoingActivity = null;
                List<WorkflowProcessPath> outgoingPaths = this.FindOutgoingPaths(startActivity);
                for (int i = 0; outgoingPaths != null && i <= outgoingPaths.Count - 1; i++)
                {
                    if (outgoingPaths[i].IsComplete)
                    {
                        outgoingIndex = FindActivityListIndex(MappedActivities, outgoingPaths[i].RelatedId);
                        outgoingActivity = MappedActivities[outgoingIndex];
                        if (outgoingActivity.IsClosed && !restoredActivities.Contains(outgoingActivity))
                        {
                            this.FindCandidateIteration(outgoingActivity, restoredActivities);
                        }
                    }
                }
            }
            return resultActivity;
        }

        /// <summary>
        /// Wraps one activity in a list; null is passed through, which leads to no clones and an
        /// empty CompletePaths call.
        /// </summary>
        internal void RestoreIfRequires(WorkflowProcessActivity fromActivity)
        {
            List<WorkflowProcessActivity> pathsToRun = null;
            if (fromActivity != null)
            {
                pathsToRun = new List<WorkflowProcessActivity>();
                pathsToRun.Add(fromActivity);
            }
            this.RestoreIfRequires(pathsToRun);
        }

        /// <summary>
        /// First pass clones each candidate activity, records the clone in ClonedAs and collects
        /// its incoming and outgoing paths without duplicates. Second pass clones each collected
        /// path with its ends redirected to clones where they exist. New copies of complete paths
        /// whose source was not cloned are completed together in one call at the end.
        /// </summary>
        internal void RestoreIfRequires(List<WorkflowProcessActivity> fromActivities)
        {
            List<WorkflowProcessPath> pathsToClone = new List<WorkflowProcessPath>();
            WorkflowProcessActivity clonedActivity = null;
            List<WorkflowProcessPath> iterationPaths = null;
            List<WorkflowProcessActivity> activitiesToClone = this.FindRestorationCandidates(fromActivities);
            foreach (WorkflowProcessActivity clonableActivity in activitiesToClone ?? new List<WorkflowProcessActivity>())
            {
                iterationPaths = this.FindIncomingPaths(clonableActivity);
                if (iterationPaths != null)
                {
                    foreach (WorkflowProcessPath newPath in iterationPaths)
                    {
                        if (!pathsToClone.Contains(newPath))
                        {
                            pathsToClone.Add(newPath);
                        }
                    }
                }

                iterationPaths = this.FindOutgoingPaths(clonableActivity);
                if (iterationPaths != null)
                {
                    foreach (WorkflowProcessPath newPath in iterationPaths)
                    {
                        if (!pathsToClone.Contains(newPath))
                        {
                            pathsToClone.Add(newPath);
                        }
                    }
                }

                clonedActivity = clonableActivity.Clone(Context, Process.Id);
                // Set on the mapped wrapper itself, so FindMappedActivity in the second pass sees
                // the link.
                clonableActivity.ClonedAs = clonedActivity;
            }

            WorkflowProcessActivity sourceMappedItem = null;
            WorkflowProcessActivity relatedMappedItem = null;
            string newSourceId = null;
            string newRelatedId = null;
            string newPathId = null;
            bool needCompletePath = false;
            List<string> completingPaths = new List<string>();
            foreach (WorkflowProcessPath processPath in pathsToClone)
            {
                needCompletePath = false;
                sourceMappedItem = FindMappedActivity(processPath.SourceId);
                // Example: for C->A where only A was cloned as A', the copy runs C->A' and is
                // completed if C->A was complete; a path between two clones starts uncompleted.
                if (sourceMappedItem.ClonedAs == null)
                {
                    newSourceId = sourceMappedItem.Id;
                    needCompletePath = processPath.IsComplete;
                }
                else
                {
                    newSourceId = sourceMappedItem.ClonedAs.Id;
                }

                relatedMappedItem = FindMappedActivity(processPath.RelatedId);
                if (relatedMappedItem.ClonedAs == null)
                {
                    newRelatedId = relatedMappedItem.Id;
                }
                else
                {
                    newRelatedId = relatedMappedItem.ClonedAs.Id;
                }

                // The clone call is chosen by whether the source activity is closed and not
                // cloned, like C in the example above.
                if (sourceMappedItem.IsClosed && sourceMappedItem.ClonedAs == null)
                {
                    newPathId = processPath.CloneWithPermissionsFaked(Context, newSourceId, newRelatedId);
                }
                else
                {
                    newPathId = processPath.Clone(Context, newSourceId, newRelatedId);
                }

                if (needCompletePath)
                {
                    completingPaths.Add(newPathId);
                }
            }

            Context.Workflow.CompletePaths(completingPaths.ToArray());
        }
    }
}
