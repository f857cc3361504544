/*
 * Parses a list of rules from an XML configuration file when constructed, then checks project XML
 * documents against them on worker threads. Each run merges every rule's result into one
 * ProjectValidity, stores it in the shared ProjectValidityGroup and raises ValidationPerformed
 * with that group. Failures go to ErrorCollected handlers when any are attached, and otherwise are
 * thrown as BTException. The language code selects the localized string resource, and
 * ChangeLanguage swaps it together with the leaf description table that is passed to the rules.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;

using CalraVia.SVM.Localization;
using CalraVia.SVM.Model.RulesImplementation;
using CalraVia.SVM.Parser;

using System.IO;

using CalraVia.Core.Exceptions;
using CalraVia.Core.Resources;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.SVM
{

    //******************************************************************************************
    public delegate void ValidationResultReadyEventHandler(ProjectValidityGroup prjValidity);


    //******************************************************************************************
    public class SVM : GUIMasterModule
    {
        /// <summary>
        /// Compared by ChangeLanguage and used by InitLanguageManager to build the resource name.
        /// </summary>
        private string _langCode;
        private List<Rule> _rules = null;
        private Hashtable _customErrors = null;

        private ProjectValidity _projectErrors = null;
        private ProjectValidityGroup _prjValidity = null;

        /// <summary>
        /// ErrorCollected forwards subscriptions here so the class can test for handlers and invoke
        /// them, and both CollectException and the worker's catch block depend on that test.
        /// </summary>
        private event ErrorCollectedEventHandler ErrorCollectedEvent;

        public override event ErrorCollectedEventHandler ErrorCollected
        {
            add { ErrorCollectedEvent += value; }
            remove { ErrorCollectedEvent -= value; }
        }

        /// <summary>
        /// Raised on the worker thread rather than the thread that called Validate, and only when
        /// validation succeeded.
        /// </summary>
        public event ValidationResultReadyEventHandler ValidationPerformed;

        /// <summary>
        /// Passed unchanged to every rule's Validate, and ChangeLanguage replaces the whole table
        /// rather than its entries.
        /// </summary>
        public Hashtable HtLeafDescription = null;
        private object lockObject = new object();

        //********************************************************************************************
        public SVM(string basePath, string configurationXml, string langCode, TxtResourceManager rm)
        {
            try
            {
                // Set first because InitLanguageManager builds the resource name from it.
                _langCode = langCode; 
                
                InitLanguageManager();
                Localize.Master = rm;

                HtLeafDescription = new Hashtable();
                _prjValidity = new ProjectValidityGroup();
                _rules = RuleParser.ParseRules(Path.Combine(basePath, configurationXml));             
            }
            catch (Exception exception){
                // Unless a handler is already attached, CollectException rethrows, so construction
                // fails with a BTException: the original one, or one carrying the err.UnableInit
                // message for any other exception.
                if (exception is BTException)
                    CollectException(exception);
                else
                    CollectException(new BTException(Localize.GetString("err.UnableInit")));
            }
        }


        public void Validate(XmlDocument projectXml)
        {
            // Each validation runs on its own thread; the lock serializes starting the threads and
            // their validations, so an overlapping call waits for the running one.
            lock (lockObject)
            {
                ThreadStart threadDelegate = new ThreadStart(
                    delegate()
                    {
                        try
                        {
                            // Taken on the worker, this waits until the outer lock in Validate is
                            // released and keeps two runs from storing results at the same time.
                            lock (lockObject)
                                _prjValidity.SetProjectValidity(DoProjectXmlValidation(projectXml, HtLeafDescription));

                            // Raised after the lock is released, with the shared group itself as
                            // the argument.
                            if (ValidationPerformed != null)
                                ValidationPerformed(_prjValidity); 
                        }
                        catch (Exception exception)
                        {
                            // With no ErrorCollected subscriber nobody is told: a rethrow here would
                            // be unhandled on the worker thread and end the process.
                            if (ErrorCollectedEvent == null)
                                return;

                            // Same mapping as in the constructor, except that other exceptions get
                            // the err.UnableValidate message.
                            if (exception is BTException)
                                CollectException(exception);
                            else
                                CollectException(new BTException(Localize.GetString("err.UnableValidate")));
                        }
                    }
                );

                // A thread created this way is a foreground thread, so the process keeps running
                // until validation ends, while Validate itself returns at once.
                new Thread(threadDelegate).Start();
            }
        }

        private ProjectValidity DoProjectXmlValidation(XmlDocument prj, Hashtable htLeafDescription)
        {
            // Each run gets a fresh result tagged with the SVM owner id, and with no rules it
            // stays empty apart from that id.
            ProjectValidity prjValidity = new ProjectValidity();
            prjValidity.OwnerId = ProjectValidityUtility.SVM_OWNER_ID;

            // Rules run in list order, and each one's result is merged into the same object.
            foreach (Rule rule in _rules)
                prjValidity.Merge(rule.Validate(prj, htLeafDescription));

            return prjValidity;
        }


        private List<ProjectValidity> GetCustomValidity()
        {
            var query = from prjVal in _prjValidity.GetProjectValidityList()
                        where ProjectValidityUtility.IsProjectValidityRelatedToCustomErrors(prjVal)
                        select prjVal;

            return query.ToList<ProjectValidity>();
        }


        public void ChangeLanguage(string langCode, TxtResourceManager masterResource, Hashtable htLeafDescription)
        {
            // string.Equals is ordinal and case-sensitive, so going from en to en changes nothing,
            // not even HtLeafDescription or Localize.Master, while en to EN reloads everything.
            if (_langCode.Equals(langCode))
                return; 
            
            HtLeafDescription = htLeafDescription;           
            _langCode = langCode;

            InitLanguageManager();
            Localize.Master = masterResource;            
        }


        public void Dispose()
        {
            // After this _rules is null, so a later Validate fails inside the worker and is
            // reported as err.UnableValidate when a handler is attached.
            if (_rules != null) 
                _rules.Clear();

            _rules = null;
        }

        public bool IsProjectValid()
        {
            // Reflects whatever was last stored in the group, either by a finished validation or
            // by SetCustomErrors.
            return _prjValidity.IsProjectValid();
        }

        public void SetCustomErrors(ProjectValidity prjVal)
        {
            _prjValidity.SetProjectValidity(prjVal);            
        }

        private void InitLanguageManager()
        {
            // For the language code it, the resource base name becomes SVM.strings.it.
            Localize.SvmResourceManager = LanguageManager.InitLanguage("SVM.Resources", "SVM.strings." + _langCode, _langCode);
        }

        private void CollectException(Exception exception)
        {
            // With no subscriber the exception is rethrown to the caller; the worker thread does
            // not call this without a subscriber.
            if (ErrorCollectedEvent != null)
                ErrorCollectedEvent(this, exception);
            else
            {
                if (exception is BTException) throw exception;
                else throw new BTException(Localize.GetString("err.UnableInit"));
            }
        }

        private List<ProjectValidity> GetCustomProjectValidities()
        {
            List<ProjectValidity> list = new List<ProjectValidity>();

            IEnumerator e = _customErrors.Values.GetEnumerator();
            while (e.MoveNext())
            {
                ProjectValidity val = (ProjectValidity)e.Current;
                if (val != null) list.Add(val);
            }

            return list;
        }        
    }
}
