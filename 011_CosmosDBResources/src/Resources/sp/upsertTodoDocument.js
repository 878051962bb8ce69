// Writes a document as the new version of its DocumentID: stamps _INF.Timestamp (database clock), marks the
// other current versions Outdated (2) when the new one is current (DocumentStatus 1), and upserts it.
// The body is a WriteItemFeedback {DatabaseID, Timestamp}.
function upsertTodoDocument(document) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var doc = typeof document === "string" ? JSON.parse(document) : document;
    if (!doc._INF) doc._INF = {};
    doc._INF.Timestamp = Date.now();

    var query = {
        query: "SELECT * FROM c WHERE c._INF.DocumentID = @documentID AND c._INF.DocumentStatus = 1",
        parameters: [{ name: "@documentID", value: doc._INF.DocumentID }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, older) {
        if (err) throw err;
        older.forEach(function (old) {
            if (old.id === doc.id || doc._INF.DocumentStatus !== 1) return;
            old._INF.DocumentStatus = 2;
            collection.replaceDocument(old._self, old, {}, function (replaceErr) {
                if (replaceErr) throw replaceErr;
            });
        });
        var ok = collection.upsertDocument(collection.getSelfLink(), doc, {}, function (upsertErr, written) {
            if (upsertErr) throw upsertErr;
            response.setBody({ DatabaseID: written.id, Timestamp: written._INF.Timestamp });
        });
        if (!ok) throw new Error("upsertTodoDocument: upsert not accepted");
    });
    if (!accepted) throw new Error("upsertTodoDocument: query not accepted");
}
