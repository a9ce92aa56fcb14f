/*
 * Runs a compare as an ordered series of parser stages, chosen by the Scope of the first settings
 * entry, and reports progress to the WPF UI between stages. Each stage builds a parser around this
 * tracker, posts a numbered step callback to the application dispatcher and awaits it, then awaits
 * the parser's Load and disposes the parser before the next stage begins. The method polls the
 * shared cancellation token source between stages, so a cancel request stops the sequence at the
 * next stage boundary. Scope 3 runs ten parsers with twelve step callbacks. Scope 2 runs
 * twenty-three parsers with twenty-five callbacks and ends with the same ten stages in the same
 * order.
 */
using System;
using System.Windows;

namespace Pelvera.SPInsight.Compare
{
    public partial class CompareTracker : IDisposable
    {
        /// <summary>
        /// Because the method is async void, it returns to its caller at the first await that is
        /// not yet complete, and the caller gets no task to await. Progress and completion show
        /// only through the OnPartialCompareStep and OnFullCompareStep callbacks. An exception from
        /// a Load or a callback is not caught here, so the remaining stages do not run.
        /// </summary>
        private async void SyncCompare()
        {
            // Only the entry at index 0 of _settings is read, so one must exist when this runs. A
            // Scope other than 3 or 2 matches no case, and the method ends without posting any
            // callback or running any parser.
            switch (_settings[0].Scope)
            {
                // The scope 3 path runs ten parsers with step callbacks 1 to 12. Steps 2 and 12
                // have no parser of their own.
                case 3:
                    // This check comes before any work, so a cancel that arrived before the
                    // compare started posts no callback at all.
                    if (tokenSource.IsCancellationRequested) { return; }

                    // The using block disposes the parser once Load completes or throws, before
                    // the next stage builds its parser. At most one parser created here is alive
                    // at a time.
                    using (CompareRegionalSettingParser parser = new CompareRegionalSettingParser(this))
                    {
                        // BeginInvoke queues the callback on the UI thread and returns a
                        // DispatcherOperation. Awaiting it resumes only after the callback has
                        // run, so the UI shows the step before Load starts. Because the post sits
                        // inside the using block, it runs after the parser is constructed.
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep1));
                        // Load runs to completion before the next check. This method tests
                        // cancellation only between stages, so a request made during Load takes
                        // effect at the following check.
                        await parser.Load();
                    }

                    // Each check returns outright, so no later step callback is posted, including
                    // the final one, and this method sends the UI no separate stop notice.
                    if (tokenSource.IsCancellationRequested) { return; }

                    // Step 2 sits between the first and second parsers and has no parser of its
                    // own. It comes after the cancellation check, so a cancel during the
                    // CompareRegionalSettingParser Load skips it.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep2));

                    using (CompareSecureStoreAdminParser parser = new CompareSecureStoreAdminParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep3));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareInfoPathParser parser = new CompareInfoPathParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep4));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmSolutionParser parser = new CompareFarmSolutionParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep5));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmTimerJobParser parser = new CompareFarmTimerJobParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep6));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmWebParser parser = new CompareFarmWebParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep7));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSPIFarmParser parser = new CompareSPIFarmParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep8));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSPISiteParser parser = new CompareSPISiteParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep9));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareAlertParser parser = new CompareAlertParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep10));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareManagedPropertiesParser parser = new CompareManagedPropertiesParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep11));
                        await parser.Load();
                    }

                    // No cancellation check comes before this final callback. Step 12 is therefore
                    // posted whenever the last Load finishes, even if cancellation was requested
                    // while that Load ran. It is the last callback on this path.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(OnPartialCompareStep12));
                    break;
                // The scope 2 path runs twenty-three parsers with step callbacks 1 to 25. Steps 2
                // and 25 have no parser of their own.
                case 2:
                    if (tokenSource.IsCancellationRequested) { return; }

                    // The first thirteen stages, CompareCILParser through CompareWebParser, do not
                    // appear on the scope 3 path. They run before the shared ten-stage tail, and
                    // 13 plus 10 gives the twenty-three parsers.
                    using (CompareCILParser parser = new CompareCILParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep1));
                        await parser.Load();
                    }

                    // Unlike the scope 3 path, step 2 here is posted before the cancellation
                    // check. It still runs after the CompareCILParser stage even when cancellation
                    // was requested during that Load.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep2));

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareWebTemplateParser parser = new CompareWebTemplateParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep3));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareContentTypeParser parser = new CompareContentTypeParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep4));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareListParser parser = new CompareListParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep5));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareListContentTypeParser parser = new CompareListContentTypeParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep6));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareListItemParser parser = new CompareListItemParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep7));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareWebPartParser parser = new CompareWebPartParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep8));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareImportedErrorFileParser parser = new CompareImportedErrorFileParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep9));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmParser parser = new CompareFarmParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep10));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareTimerJobParser parser = new CompareTimerJobParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep11));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareWebApplicationParser parser = new CompareWebApplicationParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep12));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSiteParser parser = new CompareSiteParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep13));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareWebParser parser = new CompareWebParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep14));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    // From here on, the stages repeat the scope 3 sequence under step numbers 15
                    // to 24. For example, CompareSecureStoreAdminParser runs under step 3 on the
                    // partial path and step 16 here, and no extra step callback comes between it
                    // and the CompareRegionalSettingParser stage.
                    using (CompareRegionalSettingParser parser = new CompareRegionalSettingParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep15));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSecureStoreAdminParser parser = new CompareSecureStoreAdminParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep16));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareInfoPathParser parser = new CompareInfoPathParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep17));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmSolutionParser parser = new CompareFarmSolutionParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep18));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmTimerJobParser parser = new CompareFarmTimerJobParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep19));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareFarmWebParser parser = new CompareFarmWebParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep20));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSPIFarmParser parser = new CompareSPIFarmParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep21));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareSPISiteParser parser = new CompareSPISiteParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep22));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareAlertParser parser = new CompareAlertParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep23));
                        await parser.Load();
                    }

                    if (tokenSource.IsCancellationRequested) { return; }

                    using (CompareManagedPropertiesParser parser = new CompareManagedPropertiesParser(this))
                    {
                        await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep24));
                        await parser.Load();
                    }

                    // As with step 12 on the scope 3 path, no cancellation check comes before this
                    // final callback, so it follows the last Load even if a cancel arrived during
                    // that Load.
                    await Application.Current.Dispatcher.BeginInvoke(new Action(OnFullCompareStep25));
                    break;
            }
        }
    }
}
