// Deletes every document the query returns. The body is {deleted, continuation}; continuation is true when
// the server stopped accepting requests before all were deleted, and the caller calls again.
function bulkDeleteSproc(query) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var result = { deleted: 0, continuation: true };
    queryAndDelete();

    function queryAndDelete() {
        var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, docs) {
            if (err) throw err;
            if (docs.length > 0) {
                deleteNext(docs, 0);
            } else {
                result.continuation = false;
                response.setBody(result);
            }
        });
        if (!accepted) response.setBody(result);
    }

    function deleteNext(docs, i) {
        if (i >= docs.length) {
            queryAndDelete();
            return;
        }
        var accepted = collection.deleteDocument(docs[i]._self, {}, function (err) {
            if (err) throw err;
            result.deleted++;
            deleteNext(docs, i + 1);
        });
        if (!accepted) response.setBody(result);
    }
}
