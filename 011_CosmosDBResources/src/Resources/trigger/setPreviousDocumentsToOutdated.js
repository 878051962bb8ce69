// Pre-trigger on create: stamps _INF.Timestamp of the new version (database clock, ms since 1970 UTC)
// and, when the new version is current (DocumentStatus 1), marks every other current version of the same
// DocumentID as Outdated (2).
function setPreviousDocumentsToOutdated() {
    var context = getContext();
    var request = context.getRequest();
    var collection = context.getCollection();
    var doc = request.getBody();

    if (!doc._INF) doc._INF = {};
    doc._INF.Timestamp = Date.now();
    request.setBody(doc);
    if (doc._INF.DocumentStatus !== 1) return;

    var query = {
        query: "SELECT * FROM c WHERE c._INF.DocumentID = @documentID AND c._INF.DocumentStatus = 1",
        parameters: [{ name: "@documentID", value: doc._INF.DocumentID }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, older) {
        if (err) throw err;
        older.forEach(function (old) {
            if (old.id === doc.id) return;
            old._INF.DocumentStatus = 2;
            var ok = collection.replaceDocument(old._self, old, {}, function (replaceErr) {
                if (replaceErr) throw replaceErr;
            });
            if (!ok) throw new Error("setPreviousDocumentsToOutdated: replace not accepted");
        });
    });
    if (!accepted) throw new Error("setPreviousDocumentsToOutdated: query not accepted");
}
