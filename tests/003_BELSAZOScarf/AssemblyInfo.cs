using Xunit;

// The tests share files beside the test assembly (configuracaoSAT.sqlite, printer and queue
// folders) and process-wide environment variables, so they run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]
