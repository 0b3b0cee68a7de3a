' Defines two access methods, one sending auth in a header and one in the query.
Option Explicit On
Option Infer Off
Option Strict On

Public Enum WooCommerceAccessMethod

    WPJsonWithAuthHeader

    WPJsonWithQueryAuth

End Enum
