// Returns the current documents (DocumentStatus 1) of a project whose DefinitionID is definitionPath.
function getResourceFileFromParentProject(projectID, definitionPath) {
    var collection = getContext().getCollection();
    var response = getContext().getResponse();
    var query = {
        query: "SELECT * FROM c WHERE c._INF.ProjectID = @projectID AND c._INF.DefinitionID = @definitionPath AND c._INF.DocumentStatus = 1",
        parameters: [{ name: "@projectID", value: projectID }, { name: "@definitionPath", value: definitionPath }]
    };
    var accepted = collection.queryDocuments(collection.getSelfLink(), query, {}, function (err, docs) {
        if (err) throw err;
        response.setBody(docs);
    });
    if (!accepted) throw new Error("getResourceFileFromParentProject: query not accepted");
}
