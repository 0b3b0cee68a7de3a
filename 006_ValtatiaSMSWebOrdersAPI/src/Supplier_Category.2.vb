Imports Newtonsoft.Json
