/*
 * Runs one publishing directive against a list of worksheets: it saves them to a folder, emails
 * them and uploads them by FTP, in that order, for each stage that is enabled and configured. Each
 * stage has its own try, so a failure is appended to the error text and the next stage still runs.
 * Worksheets can be passed straight to Publish, or collected one at a time and sent with
 * PublishCOMWorksheetList. That second route switches the instance into a COM mode that suppresses
 * status events and exception collection.
 */
namespace Evdavia.NET.PublishingEngine
{
    using System;
    using System.Collections.Generic;
    using Evdavia.NET.Publishing;

    public class Publisher
    {
        private const string DISTRIBUTIONDIRECTIVE_FILE_EXTENSION = ".rul";
        private PublishingDirective _directive;
        /// <summary>
        /// Backing delegate for the Status event; Publish invokes it directly after a null check.
        /// </summary>
        private StatusEventHandler _status;
        private List<object> _COMworksheetlist = new List<object>();
        /// <summary>
        /// Add and remove repeat Delegate.Combine or Delegate.Remove until CompareExchange swaps
        /// the field with no other thread having changed it in between. Concurrent subscriptions
        /// are therefore not lost, and no lock is taken.
        /// </summary>
        public event StatusEventHandler Status
        {
            add
            {
                StatusEventHandler handler2;
                StatusEventHandler status = this._status;
                do
                {
                    handler2 = status;
                    StatusEventHandler value2 = (StatusEventHandler) Delegate.Combine(handler2, value);
                    status = System.Threading.Interlocked.CompareExchange<StatusEventHandler>(ref this._status, value2, handler2);
                }
                while (status != handler2);
            }

            remove
            {
                StatusEventHandler handler2;
                StatusEventHandler status = this._status;
                do
                {
                    handler2 = status;
                    StatusEventHandler value2 = (StatusEventHandler) Delegate.Remove(handler2, value);
                    status = System.Threading.Interlocked.CompareExchange<StatusEventHandler>(ref this._status, value2, handler2);
                }
                while (status != handler2);
            }
        }
        public Publisher(PublishingDirective Directive)
        {
            this._directive = Directive;
        }
        /// <summary>
        /// Worksheets collected here are published together by PublishCOMWorksheetList.
        /// </summary>
        public void AddToCOMWorksheetList(object COMworksheet)
        {
            this._COMworksheetlist.Add(COMworksheet);
        }
        /// <summary>
        /// Sets both the instance flag and the IsCOMPublish app domain slot that Emailer reads.
        /// Neither is reset afterwards, so later Publish calls on this instance, and Emailer sends
        /// anywhere in the app domain, also run in COM mode.
        /// </summary>
        public void PublishCOMWorksheetList()
        {
            _isCOMPublish = true;
            AppDomain.CurrentDomain.SetData("IsCOMPublish", true);
            Publish(this._COMworksheetlist);
            // Clearing the list, then forcing a collection and waiting for finalizers, lets the
            // wrappers of the published COM worksheets be released once nothing else references
            // them.
            this._COMworksheetlist.Clear();
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.WaitForFullGCComplete();
        }
        public bool ErrorsOccurred { get; set; }
        public string Errors { get; set; }
        public string DetailedErrors { get; set; }
        public List<Exception> ErrorExceptions { get; set; }

        /// <summary>
        /// When true, status events are not raised and caught exceptions are not added to
        /// ErrorExceptions, but Errors and DetailedErrors are still filled.
        /// </summary>
        private bool _isCOMPublish = false;

        public void Publish(List<object> worksheetsList)
        {
            this.Errors = "";
            this.DetailedErrors = "";
            this.ErrorsOccurred = false;
            // A new exception list is created on each call, so a list kept from an earlier call is
            // left unchanged.
            this.ErrorExceptions = new List<Exception>();
            try
            {
                // Each stage's cast runs outside that stage's inner try. A directive of the wrong
                // type therefore lands in the outer catch and skips every later stage.
                DirectoryFileSaveDirective directoryFileSaveDirective = (DirectoryFileSaveDirective)this._directive.DirectoryDirective;
                try
                {
                    // The folder stage needs a non-null, enabled directive with a non-empty
                    // Location.
                    if (directoryFileSaveDirective != null && directoryFileSaveDirective.isEnabled && directoryFileSaveDirective.Location != null && directoryFileSaveDirective.Location.Length > 0)
                    {
                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(string.Format(LangResource.GetResValue("PUBENG_FILEPUBLISH_STATUS", "Publishing {0} to {1}"), LangResource.GetResValue("PUBENG_FILEPUBLISH_STATUS_SHEETDESC", "sheet"), directoryFileSaveDirective.Location));
                        }

                        var filePublisher = new FilePublisher(directoryFileSaveDirective, worksheetsList);
                        filePublisher.Publish();

                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(LangResource.GetResValue("PUBENG_FILEPUBLISH_COMPLETE", "Publishing Complete"));
                        }
                    }
                }
                catch (Exception ex)
                {
                    this.ErrorsOccurred = true;
                    // Each entry starts with two line breaks, names the directive by its file,
                    // then adds the exception message. DetailedErrors gets ex.ToString(), with its
                    // stack trace, instead.
                    this.Errors = this.Errors + "\r\n\r\n" +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHESIMPLE_FILEPUBLISH","Error occurred during file publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.Message;
                    this.DetailedErrors = this.DetailedErrors + "\r\n\r\n " +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHEDETAILED_FILEPUBLISH", "Error occcurred during file publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.ToString();
                    if (!_isCOMPublish)
                    {
                        ErrorExceptions.Add(ex);
                    }
                }


                EmailMessage emailMessage = (EmailMessage)this._directive.EmaileDirective;
                try
                {
                    // Email runs only when To is non-empty. Emailer shows its own message boxes
                    // for missing settings and does not rethrow SMTP send failures, so those never
                    // reach this catch.
                    if (emailMessage != null && emailMessage.isEnabled && emailMessage.To != null && emailMessage.To.Length > 0)
                    {
                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(LangResource.GetResValue("PUBENG_EMAILPUBLISH_STATUS", "Emailing Report"));
                        }
                        var emailer = new Emailer(emailMessage, worksheetsList);
                        emailer.Send();
                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(LangResource.GetResValue("PUBENG_EMAILPUBLISH_COMPLETE", "Emailing Complete"));
                        }
                    }
                }
                catch (Exception ex)
                {
                    this.ErrorsOccurred = true;
                    this.Errors = this.Errors + "\r\n\r\n" +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHESIMPLE_EMAILPUBLISH","Error occurred during email publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.Message;
                    this.DetailedErrors = this.DetailedErrors + "\r\n\r\n" +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHEDETAILED_EMAILPUBLISH","Error occcurred during email publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.ToString();
                    if (!_isCOMPublish)
                    {
                        ErrorExceptions.Add(ex);
                    }
                }


                Publishing.FTPDirective fTPDirective = (Publishing.FTPDirective)this._directive.FTPDirective;

                try
                {
                    // FTP runs only when Server is non-empty. The FTPPublisher constructor already
                    // exports the files, so export errors and upload errors both land in this
                    // catch.
                    if (fTPDirective != null && fTPDirective.isEnabled && fTPDirective.Server != null && fTPDirective.Server.Length > 0)
                    {
                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(LangResource.GetResValue("PUBENG_FTPPUBLISH_STATUS", "FTP'ing Report"));
                        }
                        var fTPPublisher = new FTPPublisher(fTPDirective, worksheetsList);
                        fTPPublisher.Publish();
                        if (!_isCOMPublish)
                        {
                            if (_status != null)
                                _status(LangResource.GetResValue("PUBENG_FTPPUBLISH_COMPLETE", "FTP Complete"));
                        }
                    }
                }
                catch (Exception ex)
                {
                    this.ErrorsOccurred = true;
                    this.Errors = this.Errors + "\r\n\r\n " +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHESIMPLE_FTPPUBLISH","Error occurred during FTP publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.Message;
                    this.DetailedErrors = this.DetailedErrors + "\r\n\r\n " +
                        string.Format(LangResource.GetResValue("PUBENG_ERRCACHEDETAILED_FTPPUBLISH","Error occcurred during FTP publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.ToString();
                    if (!_isCOMPublish)
                    {
                        ErrorExceptions.Add(ex);
                    }
                }
            }
            catch (Exception ex)
            {
                // Catches what the stage blocks do not, such as a failed cast of a stage
                // directive, and records it under the general publish message.
                this.ErrorsOccurred = true;
                this.Errors = this.Errors + "\r\n\r\n " +
                    string.Format(LangResource.GetResValue("PUBENG_ERRCACHESIMPLE_ALLPUBLISH","Error occurred during  publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.Message;
                this.DetailedErrors = this.DetailedErrors + "\r\n\r\n " +
                    string.Format(LangResource.GetResValue("PUBENG_ERRCACHEDETAILED_ALLPUBLISH","Error occcurred during  publish in distribution instruction [{0}]:"), PublishValidater.GetDirectiveNameFromFileName(this._directive.File)) + "\r\n" + ex.ToString();
                if (!_isCOMPublish)
                {
                    ErrorExceptions.Add(ex);
                }
            }
        }
        #region " Delegates "


        /// <summary>
        /// Status handlers receive a single progress message, localized through LangResource.
        /// </summary>
        public delegate void StatusEventHandler(string Value);

        #endregion
    }
}
