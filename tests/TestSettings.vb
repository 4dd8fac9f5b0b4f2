' Tests run one at a time: message boxes are real forms under Xvfb, and a test closing "its" dialogs
' through Application.OpenForms would otherwise close, or wait on, another test's.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
